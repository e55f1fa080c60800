using System;
using Fendelor.Logging;

namespace Fendelor.Enums
{
    /// <summary>
    /// Creates special methods that act like those methods in 
    /// System.Enum.  This class creates the "missing methods" in Enums.
    /// </summary>
    public class EnumExtender
    {
        /// <summary>
        /// Return a boolean indicating if the string parameter is the
        /// name of a constant in the specified enum.
        /// </summary>
        /// <param name="enumType"></param>
        /// <param name="value"></param>
        /// <param name="ignoreCase"></param>
        /// <returns></returns>
        public static bool IsDefined(Type enumType, string value, bool ignoreCase)
        {
            // Any failure, such as a type that is not an enum, is logged and returns false.
            bool isDefined = false;

            try
            {
                if (ignoreCase)
                {
                    string[] names = Enum.GetNames(enumType);
                    foreach(string name in names)
                    {
                        // Case-insensitive match on the constant names only; a numeric string such
                        // as "1" never matches here.
                        if(string.Compare(name, value, true) == 0)
                        {
                            isDefined = true;
                            break;
                        }
                    }
                }
                else
                {
                    // With an exact-case string, Enum.IsDefined compares against constant names,
                    // so numeric text is false here as well.
                    isDefined = Enum.IsDefined(enumType, value);
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
            }

            return isDefined;
        }
    }
}
