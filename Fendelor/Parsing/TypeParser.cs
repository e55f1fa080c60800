/*
 * Converts loosely typed values, such as database column values, to Guid, long, int, DateTime,
 * double, bool or string, falling back to a caller-supplied default. The parse methods return the
 * value directly when it already has the target type, treat null and DBNull as missing, and
 * otherwise parse the value's ToString text.
 */
using System;

namespace Fendelor.Parsing
{
    public class TypeParser
    {
        /// <summary>
        /// Length of a Guid written as 32 hex digits in five hyphen-separated groups; strings of
        /// any other length, including braced or unhyphenated forms, keep the default.
        /// </summary>
        public const int guidLength = 36;

        public static Guid ParseGuid(object val, Guid defaultVal)
        {
            Guid valReturn = defaultVal;
            // A 36-character string that is not a valid Guid makes the constructor throw, and the
            // empty catch then keeps the default.
            try
            {
                if (val != null)
                {
                    if (val is System.Guid)
                    {
                        valReturn = (System.Guid)val;
                    }
                    else if (!(val is System.DBNull) && val.ToString().Length == guidLength)
                    {
                        valReturn = new Guid(val.ToString());
                    }

                }
            }
            catch { }
            return valReturn;
        }

        public static long ParseLong(object val, long defaultVal)
        {
            long valReturn = defaultVal;

            if (val != null)
            {
                if (val is System.Int64)
                {
                    valReturn = (System.Int64)val;
                }
                else if (val is System.DBNull || !long.TryParse(val.ToString(), out valReturn))
                {
                    // TryParse sets valReturn to zero when it fails, so the default has to be
                    // restored here; for example, "abc" with a default of -1 returns -1, not 0.
                    valReturn = defaultVal;
                }
            }
            return valReturn;
        }

        public static int ParseInt(object val, int defaultVal)
        {
            int valReturn = defaultVal;

            if (val != null)
            {
                if (val is System.Int32)
                {
                    valReturn = (System.Int32)val;
                }
                else if (val is System.DBNull || !int.TryParse(val.ToString(), out valReturn))
                {
                    valReturn = defaultVal;
                }
            }
            return valReturn;
        }

        public static DateTime ParseDateTime(object val, DateTime defaultVal)
        {
            DateTime valReturn = defaultVal;

            if (val != null)
            {
                if (val is System.DateTime)
                {
                    valReturn = (System.DateTime)val;
                }
                else if (val is System.DBNull || !System.DateTime.TryParse(val.ToString(), out valReturn))
                {
                    // Without a format provider, TryParse reads the text with the current
                    // culture's date conventions, so the same string can give different dates or
                    // fail on another culture.
                    valReturn = defaultVal;
                }
            }
            return valReturn;
        }

        public static double ParseDouble(object val, double defaultVal)
        {
            double valReturn = defaultVal;

            if (val != null)
            {
                if (val is System.Double)
                {
                    valReturn = (System.Double)val;
                }
                else if (val is System.DBNull || !System.Double.TryParse(val.ToString(), out valReturn))
                {
                    // Text is read with the current culture, so "1,5" gives 1.5 where the comma is
                    // the decimal separator but 15 where it is a group separator.
                    valReturn = defaultVal;
                }
            }
            return valReturn;
        }

        public static bool ParseBool(object val, bool defaultVal)
        {
            bool valReturn = defaultVal;

            if (val != null)
            {
                if (val is System.Boolean)
                {
                    valReturn = (System.Boolean)val;
                }
                else if (val is System.Int32 || val is System.Byte)
                {
                    // Int32 and Byte map zero to false and any other number to true, so 2 gives
                    // true; other numeric types such as Int64 fall through to bool.TryParse, which
                    // accepts only true or false text.
                    valReturn = (System.Convert.ToBoolean(val));
                }
                else if (val is System.DBNull || !bool.TryParse(val.ToString(), out valReturn))
                {
                    valReturn = defaultVal;
                }
            }
            return valReturn;
        }

        /// <summary>
        /// Unlike the parse methods, DBNull is not treated as missing here: it yields an empty
        /// string instead of the default.
        /// </summary>
        public static string CheckNullString(object val, string defaultVal)
        {
            string valReturn = defaultVal;

            if (val != null)
            {
                valReturn = val.ToString();
            }

            return valReturn;
        }
    }
}
