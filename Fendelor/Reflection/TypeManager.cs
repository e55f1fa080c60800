using System;
using System.Reflection;
using Fendelor.Logging;

namespace Fendelor.Reflection
{
	/// <summary>
	/// TypeManager is a utility class for creating
	/// instances based on the assembly-qualified name
	/// returned from the MVP tools
	/// </summary>
	public class TypeManager
	{
		private TypeManager()
		{
		}

		/// <summary>
		/// Creates an instance from the string name sent in
		/// </summary>
		/// <param name="assemblyString"></param>
		/// <returns></returns>
		public static object CreateInstance(string assemblyString)
		{
			return CreateInstance(assemblyString, null);
		}

		/// <summary>
		/// Creates an instance from the string name sent in and passes
		/// constructor parameters along with the instance being created.
		/// </summary>
		/// <param name="assemblyString"></param>
		/// <param name="parameters"></param>
		/// <returns></returns>
		public static object CreateInstance(string assemblyString, params object[] parameters)
		{
			object instance = null;

			//Need to deal with the full assembly string here.
			try
			{
				// Type.GetType returns null when the name cannot be resolved, and the null then
				// surfaces as a NullReferenceException on GetConstructor.
				Type typeInfo = Type.GetType(assemblyString);

				//Declare type[] and infer it from the parameters that get sent in, 
				//since we can't expect the lower-level type knowledge and must obtain
				//it from the reflection layer instead.
				Type[] typeInfoArray = null;

				if (parameters != null && parameters.Length > 0)
				{
					typeInfoArray = new Type[parameters.Length];

					for (int i = 0; i < parameters.Length; i++)
					{
						// Exact runtime types are used, so a null argument throws here and a
						// constructor declared with a base type or interface is not found.
						typeInfoArray[i] = parameters[i].GetType();
					}
				}
				else
				{
					typeInfoArray = new Type[0];
				}
				
				ConstructorInfo constructorInfo = typeInfo.GetConstructor(typeInfoArray);

				// GetConstructor returns null when no public constructor matches, and the call
				// here then fails.
				instance = constructorInfo.Invoke(parameters);
			}
			catch (Exception e)
			{
				Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod());
				// Logs the failure and rethrows the same exception so the stack trace is kept.
				throw;
			}

			return instance;
		}
	}
}
