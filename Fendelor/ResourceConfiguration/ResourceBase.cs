using System;
using System.Globalization;
using System.Reflection;

using Fendelor.Logging;

namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for ResourceBase.
	/// </summary>
	public class ResourceBase
	{
		/// <summary>
		/// Returns true if there is a provider available for this configuration
		/// </summary>
		public static bool IsProviderAvailable
		{
			get
			{
				// Reading this property runs ResourceProviderManager's static setup, which loads
				// the provider once.
				return ResourceProviderManager.ResourceProvider != null;
			}
		}

		protected static IResourceProvider GetResourceProvider()
		{
			return ResourceProviderManager.ResourceProvider;
		}

		/// <summary>
		/// Returns the expressed value from the resource provider that was spec'd in the expression
		/// Requires the classKey and the actual resourceName which will be resolved to a value
		/// </summary>
		/// <param name="classKey"></param>
		/// <param name="resourceKey"></param>
		/// <returns>string</returns>
		public static string GetResource(string classKey, string resourceKey)
		{
			string resource = null;

			try
			{
				if (String.IsNullOrEmpty(classKey))
				{
					// Argument failures are caught below and turned into the "[ARG-EXCEPTION]"
					// marker, so callers never see them.
					throw new ArgumentNullException("classKey", "Cannot get the resource if the classKey is not specified.");
				}

				if (String.IsNullOrEmpty(resourceKey))
				{
					throw new ArgumentNullException("resourceKey",
					                                String.Format(CultureInfo.InvariantCulture,
					                                              "Cannot get the resource from {0}, if the resourceKey is not specified.",
					                                              classKey));
				}

				IResourceProvider provider = GetResourceProvider();

				// If no provider is configured, this call fails and the result becomes
				// "[EXCEPTION]".
				resource = provider.GetResource(classKey, resourceKey);

				if (resource == null)
				{
					Logger.Log(LogLevel.Warning,
					           String.Format(CultureInfo.InvariantCulture,
					                         "Resource '{0}' in '{1}' not found!",
					                         resourceKey, classKey),
					           MethodBase.GetCurrentMethod());

					// A missing resource produces a visible marker string instead of null, so
					// bound text is never empty by accident.
					resource = "[NOT FOUND]";
				}
			}
			catch (ArgumentNullException ae)
			{
				Logger.Log(LogLevel.Error, ae, MethodBase.GetCurrentMethod());

				resource = "[ARG-EXCEPTION]";
			}
			catch (Exception ex)
			{
				Logger.Log(LogLevel.Error, ex, MethodBase.GetCurrentMethod());

				resource = "[EXCEPTION]";
			}

			return resource;
		}

		/// <summary>
		/// Returns the expressed value from the resource provider that was spec'd in the expression
		/// This method wraps GetResource(classKey, resourceKey) by actually parsing the expression
		/// before calling the method and returning the value.
		/// </summary>
		/// <param name="expression"></param>
		/// <returns>string</returns>
		public static string GetResourceFromExpression(string expression)
		{
			// Validate that the expression for the resource is specified
			if (!(String.IsNullOrEmpty(expression)))
			{
				string resourceName = null;
				string trimmedExpression = expression.TrimStart(' ');

				// The expression must be longer than the ten-character check and start with
				// "$resources:" in any letter case; anything else is returned unchanged.
				if ((trimmedExpression != null) && (trimmedExpression.Length > 10)
				    && trimmedExpression.ToLower(CultureInfo.InvariantCulture)
				    	.StartsWith("$resources:", StringComparison.Ordinal))
				{
					// Extract the text after the assignment expression
					resourceName = trimmedExpression.Substring(11);

					// Create variables to hold the parsed out class key and resource
					// name that will be used later for lookup within the provider
					string classKey = null;
					string resxResourceKey = null;

					// Get the index of the first comma ","
					int commaLocation = resourceName.IndexOf(',');
					if (commaLocation == -1)
					{
						// Without a resource key the lookup gives the "[ARG-EXCEPTION]" marker.
						return GetResource(resourceName.Trim(), null);
					}

					// Get the first value from the expression which will be the class key
					classKey = resourceName.Substring(0, commaLocation);

					// Get the second value from the expression which will be the resource key
					resxResourceKey = resourceName.Substring(commaLocation + 1);

					// See if there is a third value in the expression which would signify that
					// there is a default value that they would like to set the resource to...default is [NOT FOUND]
					int expCommaLocation = resxResourceKey.IndexOf(',');

					string defaultValue = null;
					if (expCommaLocation != -1)
					{
						//Get the default value and reset the resource to only contain the proper subvalue.
						defaultValue = resxResourceKey.Substring(expCommaLocation + 1).Trim();
						resxResourceKey = resxResourceKey.Substring(0, expCommaLocation);
					}

					// Keys are trimmed, so spaces after commas are allowed.
					expression = GetResource(classKey.Trim(), resxResourceKey.Trim());
					if (defaultValue != null && expression == "[NOT FOUND]")
					{
						expression = defaultValue;
					}
				}
			}

			return expression;
		}
	}
}
