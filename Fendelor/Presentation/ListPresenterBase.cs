/*
 * Abstract base for presenters that drive an IListView; it holds the view given at construction
 * and leaves initialization, command execution and export setup to derived classes.
 */
using System;
using Fendelor.Caching;
using Fendelor.Logging;
using Fendelor.Parsing;


namespace Fendelor.Presentation
{
    public abstract class ListPresenterBase
    {
        private readonly IListView _listView;

        /// <summary>
        /// The view cannot be replaced after construction, because the field is readonly and the
        /// property has only a getter.
        /// </summary>
        protected ListPresenterBase(IListView listView)
        {
            // no point to have an instantiated presenter if no view to interact with
            if (listView == null)
                throw new ArgumentNullException("listView", "ListPresenterBase expects an instance of IListView.");

            _listView = listView;
        }

        protected IListView ListView
        {
            get
            {
                return _listView;
            }
        }

        public abstract void Initialize();

        public abstract void ExecuteCommand();

        public abstract void InitializeExport();
        
    }
}
