using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Dynamic;
using System.Reflection;
using System.Text;

namespace Fendelor.Extensions
{
    public static class LinqExtender
    {
        /// <summary>
        /// The group's Count is read through its explicit interface implementation name, which is
        /// non-public. That is why the lookup in GetGroupByManyCount passes BindingFlags.NonPublic.
        /// </summary>
        private const string _groupableObjectCountPropertyName = "System.Collections.Generic.ICollection<TElement>.Count";
        private const string _groupableObjectKeyPropertyName = "Key";

        /// <summary>
        /// Converts the result of an IEnumerable object into a delimited string.
        /// </summary>
        /// <typeparam name="T">any IEnumerable object.</typeparam>
        /// <param name="source">the IEnumerable object</param>
        /// <param name="separator">the delimiter.</param>
        /// <returns></returns>
        public static string ToString<T>(this IEnumerable<T> source, string separator)
        {
            if (source == null)
                throw new ArgumentNullException("source cannot be null.");
            if (string.IsNullOrEmpty(separator))
                throw new ArgumentNullException("separator cannot be null or empty.");

            // Null elements are dropped and leave no empty slot. For example, {1, null, 2} with
            // "," gives "1,2".
            string[] items = source.Where(s => s != null).Select(s => s.ToString()).ToArray();

            return string.Join(separator, items);
        }

        /// <summary>
        /// Converts the result of an IEnumerable object into a delimited string.
        /// </summary>
        /// <typeparam name="T">any IEnumerable object.</typeparam>
        /// <param name="source">the IEnumerable object</param>
        /// <param name="separator">the delimiter.</param>
        /// <param name="quoteString">a boolean value specifying if the separated value will be quoted.</param>
        /// <returns></returns>
        public static string ToString<T>(this IEnumerable<T> source, string separator, bool quoteString)
        {
            // The unquoted case delegates early, so its argument checks happen in the other
            // overload.
            if (!quoteString) return ToString(source, separator);

            if (source == null)
                throw new ArgumentNullException("source cannot be null.");
            if (String.IsNullOrEmpty(separator))
                throw new ArgumentNullException("separator cannot be null or empty.");

            // Each value is wrapped in double quotes, and embedded quotes are left as they are.
            // For example, a and b with ";" give "a";"b".
            string[] items = source.Where(s => s != null).Select(s => String.Format("{0}{1}{0}", "\"", s.ToString()))
                .ToArray();
            return String.Join(separator, items);
        }

        /// <summary>
        /// Performs the specified action on each element.
        /// </summary>
        /// <typeparam name="T">any IEnumerable object.</typeparam>
        /// <param name="source">the IEnumerable object</param>
        /// <param name="action">the expression to perform for each element.</param>
        public static void ForEach<T>(this IEnumerable<T> source, Action<T> action)
        {
            // This runs immediately and enumerates the source once, unlike the deferred LINQ
            // operators.
            foreach (var item in source)
            {
                action.Invoke(item);
            }
        }

        /// <summary>
        /// Converts a collection of items into a CSV string. If propertyNames are specified then the CSV will contains the specified columns only.
        /// </summary>
        /// <param name="items"></param>
        /// <param name="propertyNames"></param>
        /// <returns></returns>
        public static string AsCsv(this System.Collections.IList items, params string[] propertyNames)
        {
            return ((System.Collections.IEnumerable)items).AsCsv(propertyNames);
        }

        /// <summary>
        /// Converts a collection of items into a CSV string. If propertyNames are specified then the CSV will contains the specified columns only.
        /// </summary>
        /// <param name="items"></param>
        /// <param name="propertyNames"></param>
        /// <returns></returns>
        public static string AsCsv(this System.Collections.IEnumerable items, params string[] propertyNames)
        {
            PropertyInfo[] members = null;
            StringBuilder sb = new StringBuilder();

            // Columns are fixed from the first item's runtime type, so later items must expose the
            // same properties. No header row is written.
            foreach (object item in items)
            {
                // if null then we only need to do this once.
                if (members == null)
                {
                    Type t = item.GetType();

                    // if has property names provided then only use those.
                    if (propertyNames != null && propertyNames.Length > 0)
                    {
                        members = new PropertyInfo[propertyNames.Length];
                        for (int i = 0; i < propertyNames.Length; i++)
                        {
                            // Columns follow the order of propertyNames.
                            members[i] = t.GetProperty(propertyNames[i]);
                        }
                    }
                    else
                    {
                        // Column order is whatever GetProperties returns, which is not guaranteed
                        // to be declaration order.
                        members = t.GetProperties();
                    }
                }

                foreach (PropertyInfo member in members)
                {
                    // Every value is followed by a comma, and the last one is removed before the
                    // line break.
                    sb.Append(ToCsvValue(member.GetValue(item, null))).Append(",");
                }

                // trim off the last comma and create new line.
                sb.Length--;
                sb.AppendLine();
            }

            return sb.ToString();
        }

        private static string ToCsvValue<T>(this T item)
        {
            if (item == null) return string.Empty;

            // Strings are always quoted, even numeric ones, and inner quotes become \". For
            // example, say "hi" is written as "say \"hi\"".
            if (item is string)
            {
                return StringExtender.With("\"{0}\"", item.ToString().Replace("\"", "\\\""));
            }

            double dummy;
            // A non-string whose text parses as a double under the current culture is written
            // bare in the invariant culture, for example 1.5, so a decimal comma cannot split the
            // column. Anything else, such as a date, is quoted.
            if (double.TryParse(item.ToString(), out dummy))
            {
                return Convert.ToString(item, System.Globalization.CultureInfo.InvariantCulture);
            }
            return StringExtender.With("\"{0}\"", item);
        }

        /// <summary>
        /// Creates a collection of strings where each individual string's length remains within the limit specified.
        /// </summary>
        /// <param name="items"></param>
        /// <returns></returns>
        public static Collection<string> ToStringCollection(this System.Collections.IList items, int limit)
        {
            Collection<string> returnValue = new Collection<string>();
            StringBuilder stringLengthChecker = new StringBuilder();

            for (int itemIndex = 0; itemIndex < items.Count; itemIndex++)
            {
                string itemToAdd = items[itemIndex].ToString();

                // The +1 accounts for the joining space. With limit 10, "abcd" and "efgh" give
                // "abcd efgh" (9 characters). Adding "ij" would need 9+2+1=12, so a new chunk
                // starts. An item longer than the limit is still added whole, so a chunk can
                // exceed the limit.
                if (stringLengthChecker.Length > 0 && (stringLengthChecker.Length + itemToAdd.Length + 1) > limit)
                {
                    returnValue.Add(stringLengthChecker.ToString());
                    stringLengthChecker.Length = 0;
                }

                if (stringLengthChecker.Length > 0) stringLengthChecker.Append(" ");
                stringLengthChecker.Append(itemToAdd);
            }

            // capture the reamining content of stringLengthChecker.Length
            if (stringLengthChecker.Length > 0)
            {
                returnValue.Add(stringLengthChecker.ToString());
            }

            return returnValue;
        }

        /// <summary>
        /// Performs grouping from a specified IQueryable.
        /// Please be aware that this extension method uses Dynamic LINQ.
        /// </summary>
        /// <param name="source">the specified source</param>
        /// <param name="columns">column names corresponding to the properties of the object on the IQueryable source to use as grouping keys</param>
        /// <returns>IQueryable of GroupResults (which contains the column name, key, and group by result)</returns>
        /// <example>
        /// 1. Group by City
        /// var query = people.GroupByMany("City");
        /// 2. Group by City then by Gender
        /// var query = people.GroupByMany("City", "Gender");
        /// 3. Treat IEnumerable or IList object as a queryable (will run through query engine to avoid unnecessary IL check casting error) then perform group by City in then Gender
        /// var query = people.AsQueryable().GroupByMany(default(Person), "City", "Gender");
        /// 4. Object type can be inferred based on IQueryable itself. No need to provide the type of the object: default(Person)
        /// var query = people.AsQueryable().GroupByMany("City", "Gender");
        /// Then iterate the IQueryable using PrintResults
        /// public static void PrintResults(IQueryable query, int level)
        /// {
        ///     if (level == 0) Console.WriteLine("----------------Start of Result------------------");
        ///     Console.WriteLine("Level {0} entry: {1}", level, query.ElementType.Name);
        ///     foreach (var item in query)
        ///     {
        ///         GroupResult itemResult = (GroupResult)item;
        ///         Console.WriteLine("{0}Group By {1}: {2} Count: {3}", Environment.NewLine, itemResult.ColumnName, itemResult.Key, itemResult.Count);
        ///         if (itemResult.SubGroups != null) PrintResults(itemResult.SubGroups, level + 1);
        ///     }
        ///     if (level == 0) Console.WriteLine("----------------End of Result------------------");
        /// }
        /// </example>
        public static IQueryable GroupByMany(this IQueryable source, params string[] columns)
        {
            IQueryable result = null;
            // Recursion stops here. With no columns left the result is null, which becomes
            // SubGroups at the deepest level.
            if (columns != null && columns.Length > 0)
            {
                string key = columns.First();
                string[] nextKeys = columns.Skip(1).ToArray();

                // GroupBy(key, "it") is Dynamic LINQ, where "it" selects the whole element.
                // AsEnumerable makes the GroupResult projection run in memory instead of through
                // the query provider. Each group is wrapped again with AsQueryable for the next
                // level. The Select is lazy, so deeper levels are built only when the result is
                // enumerated, and again on each new enumeration.
                result =
                    source.GroupBy(key, "it").OfType<System.Collections.IEnumerable>().AsEnumerable()
                        .Select(g => new GroupResult
                                         {
                                             ColumnName = key,
                                             Key = GetGroupByManyKey(g),
                                             Count = GetGroupByManyCount(g),
                                             Items = nextKeys.Length > 0 ? null : g,
                                             SubGroups = GroupByMany(g.AsQueryable(), nextKeys)
                                         }).AsQueryable();
            }
            return result;
        }

        private static int GetGroupByManyCount(object groupableObject)
        {
            int count = 0;

            if (groupableObject != null)
            {
                Type type = groupableObject.GetType();
                PropertyInfo property = type.GetProperty(_groupableObjectCountPropertyName,
                                                         BindingFlags.Instance | BindingFlags.NonPublic);
                // This returns 0 when the property cannot be found or read.
                if (property != null && property.CanRead) count = (int) property.GetValue(groupableObject, null);
                property = null;
                type = null;
            }

            return count;
        }

        private static object GetGroupByManyKey(object groupableObject)
        {
            object key = string.Empty;
            if (groupableObject != null)
            {
                Type type = groupableObject.GetType();
                PropertyInfo property = type.GetProperty(_groupableObjectKeyPropertyName);

                if (property != null && property.CanRead) key = property.GetValue(groupableObject, null);
                property = null;
                type = null;
            }
            return key;
        }
    }
}
