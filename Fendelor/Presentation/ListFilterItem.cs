/*
 * A named filter value for a list presenter, with a helper that finds a filter's value by name in
 * a collection.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fendelor.Presentation
{
    /// <summary>
    /// Represents a filter to be used on a list presenter.
    /// </summary>
    public class ListFilterItem
    {
        public string Name { get; set; }

        public object Value { get; set; }

        public bool IgnorePersistence { get; set; }

        public static object GetFilterValue(Collection<ListFilterItem> filters, string filterName)
        {

            object result = null;

            if(filters != null && filters.Count > 0)
            {
                // Names are compared ordinally, ignoring case; the first match wins when names
                // repeat, and a null or empty collection or no match gives null.
                ListFilterItem item = filters.FirstOrDefault(f => string.Compare(f.Name, filterName, StringComparison.OrdinalIgnoreCase ) == 0);
                if(item != null)
                {
                    result = item.Value;
                }
            }
            return result;
        }
    }
}
