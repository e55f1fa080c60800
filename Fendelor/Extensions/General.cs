using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Text;
using System.Collections;

namespace Fendelor.Extensions
{
    /// <summary>
    /// Carries one group with its key, its element count, and optionally nested subgroups. ToString
    /// shows "Key (Count)", for example "Open (12)".
    /// </summary>
    public class GroupResult
    {
        public object Key { get; set; }
        public string ColumnName { get; set; }
        public int Count { get; set; }
        public IEnumerable Items { get; set; }
        public IQueryable SubGroups { get; set; }
        public override string ToString() { return string.Format("{0} ({1})", Key, Count); }
    }

    public static class StringExtender
    {
        /// <summary>
        /// Returns an empty string for an empty array. A null array throws. Null elements
        /// contribute nothing, but their separators are still written.
        /// </summary>
        public static string Join(this string[] values, string joinText)
        {
            StringBuilder sb = new StringBuilder();
            if (values.Length == 0)
            {
                return string.Empty;
            }
            sb.Append(values[0]);
            for (int i = 1; i < values.Length; i++)
            {
                sb.Append(joinText);
                sb.Append(values[i]);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The result can be up to three characters longer than length. A negative length throws
        /// from Substring.
        /// </summary>
        public static string TrimWithEllipsis(this string text, int length)
        {
            if (text.Length <= length)
                return text;
            return text.Substring(0, length) + "...";
        }

        public static string With(this string format, params object[] args)
        {
            // Usage: "test{0}, test{1}".With(1, 2);
            return string.Format(format, args);
        }

        /// <summary>
        /// Null or empty text counts as safe. Otherwise the text is rejected if it contains "--" or
        /// any of &lt; &gt; " ' % ; ( ) &amp; +.
        /// </summary>
        public static bool IsSafe(this string text)
        {
            return (string.IsNullOrEmpty(text) ||
                    text.IndexOf("--") == -1 && !Regex.IsMatch(text, @"[<>""'%;)(&+]"));
        }

        /// <summary>
        /// Takes a string array and converts it to an int array.  Ignores any values that are not valid for conversion; if all values are invalid it will return a zero length array.
        /// </summary>
        /// <param name="stringArray">String array to convert</param>
        /// <returns>Integer Array</returns>
        public static int[] ToIntArray(this string[] stringArray)
        {
            return ToIntCollection(stringArray).ToArray();
        }

        /// <summary>
        /// Takes a string array and converts it to an int collection.  Ignores any values that are not valid for conversion; if all values are invalid it will return a zero length collection.
        /// </summary>
        /// <param name="stringArray"></param>
        /// <returns></returns>
        public static Collection<int> ToIntCollection(this string[] stringArray)
        {
            Collection<int> intCollection = new Collection<int>();
            // Overwritten by TryParse on every pass. Values that fail to parse are skipped, not
            // added as -1.
            int value = -1;
            for (int i = 0; i < stringArray.Length; i++)
            {
                if (int.TryParse(stringArray[i], out value))
                {
                    intCollection.Add(value);
                }
            }
            return intCollection;
        }
    }
}
