/*
 * When LoadResults is false, DataSourcePresenter binds an empty data source instead of loading.
 */
using System;

namespace Fendelor.Presentation
{
    public class NeedDataSourceEventArgs : EventArgs
    {
        public bool LoadResults { get; set; }
    }
}
