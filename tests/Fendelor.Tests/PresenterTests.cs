/*
 * Drives the presenter base classes through one test view that implements both the list view and
 * the data-source view, with small subclasses that load the same three people. The list, widget
 * and data-source tests check sorting, paging, projection and caching through the view's
 * properties, load counters and the global cache provider. The wizard test checks button states
 * per page, and the converter test checks that an enum member's UIConverter attribute picks the
 * conversion. One widget case repeats in a separate application domain whose configuration has no
 * cache provider.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Fendelor.Caching;
using Fendelor.Presentation;
using Fendelor.Presentation.UPC.UIView;
using Xunit;

namespace Fendelor.Tests
{
    public class PresenterTests
    {
        /// <summary>
        /// Holds what the presenters write back, so tests read results from ListDataSource,
        /// ReceivedCount and VirtualItemCount for list and widget presenters and from DataSource
        /// for the data-source presenter.
        /// </summary>
        class View : IQueryableListView, IDataSourceView
        {
            public Guid UserId { get; set; }
            public Exception Error;
            public void Alert(string message) { }
            public void Alert(Exception exception) { Error = exception; }
            public IList ListDataSource { get; set; }
            public bool AllowCache { get; set; }
            public int ReceivedCount { get; set; }
            public string CacheKey { get; set; }
            public Collection<object> SelectedItems { get { return null; } }
            public string CommandName { get { return null; } }
            public object CommandArgs { get { return null; } }
            public string SortExpression { get; set; }
            public Collection<ListFilterItem> Filters { get { return null; } }
            public int Skip { get; set; }
            public int Take { get; set; }
            public int PageSize { get { return Take; } }
            public int VirtualItemCount { get; set; }
            public Collection<string> Columns { get; set; }
            public IList DataSource { get; set; }
            public event EventHandler NeedDataSource;
            public bool AllowCaching { get; set; }
            /// <summary>
            /// Raises NeedDataSource directly, so a presenter must have subscribed first or the
            /// call throws; LoadResults false asks for no data.
            /// </summary>
            public void Need(bool load) { NeedDataSource(this, new NeedDataSourceEventArgs { LoadResults = load }); }
        }

        static Person[] People()
        {
            // Unsorted order c 30, a 10, b 20; only a is under 18.
            return new[] { new Person("c", 30), new Person("a", 10), new Person("b", 20) };
        }

        class PeopleList : ListPresenterBase<Person>
        {
            public int Loads;
            public PeopleList(IListView view) : base(view) { }
            /// <summary>
            /// Counts each load so tests can tell a cache hit from a reload.
            /// </summary>
            protected override IQueryable<Person> GetDataSource() { Loads++; return People().AsQueryable(); }
            public override void ExecuteCommand() { }
        }

        class PeopleWidget : WidgetPresenterBase<List<Person>>
        {
            public PeopleWidget(IDataView view) : base(view) { }
            protected override List<Person> GetDataSource() { return People().ToList(); }
            /// <summary>
            /// Forms the suffix of the cache key, giving PeopleWidget.all in the widget test.
            /// </summary>
            protected override string GetSubKeyFilters() { return "all"; }
        }

        public class PeopleSource : DataSourcePresenter<List<Person>>
        {
            public int Loads;
            /// <summary>
            /// PresenterFactory builds this from its type with the view passed for both parameters,
            /// so this constructor signature has to match that call.
            /// </summary>
            public PeopleSource(IView view, IDataSourceView dataSourceView) : base(dataSourceView) { }
            protected override string GetMasterCacheKey() { return "people"; }
            protected override List<Person> GetPresenterDataSource() { Loads++; return People().ToList(); }
        }

        [Fact]
        public void ListPresenterSortsPagesAndProjectsColumns()
        {
            // Sorting by Age desc gives c, b, a; Skip 1 and Take 1 leave only b; Columns limits
            // each item to a Name property, read below by reflection on whatever type the
            // projection produces.
            View view = new View { CacheKey = "list", SortExpression = "Age desc", Skip = 1, Take = 1, Columns = new Collection<string> { "Name" }, AllowCache = true };
            PeopleList presenter = new PeopleList(view);
            presenter.Initialize();
            // VirtualItemCount counts all three rows before paging, ReceivedCount only the one
            // page.
            Assert.Equal(3, view.VirtualItemCount);
            Assert.Equal(1, view.ReceivedCount);
            Assert.Equal("b", view.ListDataSource[0].GetType().GetProperty("Name").GetValue(view.ListDataSource[0], null));

            // With AllowCache and CacheKey set, the second Initialize is served from the cache and
            // GetDataSource is not called again.
            presenter.Initialize();
            Assert.Equal(1, presenter.Loads);
            Assert.Throws<ArgumentNullException>(() => new PeopleList(null));
        }

        [Fact]
        public void WidgetPresenterBindsAndCachesItsList()
        {
            View view = new View { AllowCache = true };
            PeopleWidget widget = new PeopleWidget(view);
            widget.Initialize();
            Assert.Equal(3, view.ListDataSource.Count);
            // The list is cached under PeopleWidget.all, and ClearCache removes exactly that
            // entry.
            Assert.NotNull(CacheManager.CacheProvider.Get("PeopleWidget.all", false));
            widget.ClearCache();
            Assert.Null(CacheManager.CacheProvider.Get("PeopleWidget.all", false));

            // Without a cache provider in the config, the widget loads and clears as well.
            string config = Path.GetTempFileName();
            // The new domain gets the current domain's setup with only the configuration file
            // swapped for this empty one, so it loads the same assemblies but no cache provider.
            File.WriteAllText(config, "<configuration />");
            AppDomainSetup setup = AppDomain.CurrentDomain.SetupInformation;
            setup.ConfigurationFile = config;
            AppDomain domain = AppDomain.CreateDomain("nocache", null, setup);
            try
            {
                // DoCallBack runs the static method inside the other domain rather than this one.
                domain.DoCallBack(LoadAndClearWithoutProvider);
            }
            finally
            {
                // The domain is unloaded and the temporary file deleted even when the callback
                // fails.
                AppDomain.Unload(domain);
                File.Delete(config);
            }
        }

        static void LoadAndClearWithoutProvider()
        {
            View view = new View { AllowCache = true };
            PeopleWidget widget = new PeopleWidget(view);
            widget.Initialize();
            // CacheManager.CacheProvider is null here, yet Initialize and ClearCache still have to
            // work.
            Assert.Null(CacheManager.CacheProvider);
            Assert.Equal(3, view.ListDataSource.Count);
            widget.ClearCache();
        }

        [Fact]
        public void DataSourcePresenterAnswersTheViewFromItsCache()
        {
            View view = new View { AllowCaching = true, CacheKey = "v" };
            // The factory creates the presenter from its type and hooks it to the view's
            // NeedDataSource event, which Need raises below.
            PeopleSource presenter = (PeopleSource)PresenterFactory.GetDataSourcePresenter<List<Person>>(typeof(PeopleSource), view, view);
            view.Need(true);
            // The second request is answered from the cache under the master key, so Loads stays
            // at 1.
            view.Need(true);
            Assert.Equal(3, view.DataSource.Count);
            Assert.Equal(1, presenter.Loads);
            // LoadResults false gives an empty list rather than cached data.
            view.Need(false);
            Assert.Empty(view.DataSource);
        }

        class Button : IButtonView
        {
            public bool Visible { get; set; }
            public bool Enabled { get; set; }
        }

        class Wizard : IWizardDialogView
        {
            public int CurrentPageIndex { get; set; }
            /// <summary>
            /// Three pages, so index 2 is the last.
            /// </summary>
            public int WizardPageCount { get { return 3; } }
            public IButtonView BackButton { get; } = new Button();
            public IButtonView NextButton { get; } = new Button();
            public IButtonView FinishButton { get; } = new Button();
            public IButtonView CancelButton { get; } = new Button();
            /// <summary>
            /// The presenter hands its computed states to the view to adjust; this view sets Finish
            /// enabled on every call.
            /// </summary>
            public void ValidateButtonStates(WizardButtonStates buttonStates) { buttonStates.Finish.Enabled = true; }
        }

        [Fact]
        public void WizardButtonsFollowThePage()
        {
            Wizard wizard = new Wizard();
            WizardDialogPresenter presenter = new WizardDialogPresenter(wizard);
            presenter.ApplyButtonStates(2);
            Assert.False(wizard.BackButton.Visible);
            Assert.True(wizard.NextButton.Enabled);
            Assert.False(wizard.FinishButton.Visible);

            wizard.CurrentPageIndex = 2;
            presenter.ApplyButtonStates(2);
            Assert.True(wizard.BackButton.Enabled);
            Assert.False(wizard.NextButton.Visible);
            Assert.True(wizard.FinishButton.Visible);
            Assert.True(wizard.FinishButton.Enabled);
        }

        public class Adult : Person { }

        public class AdultConverter : IEntityViewConverter<Person, Adult>
        {
            public Collection<Adult> ConvertData(Collection<Person> input)
            {
                // Keeps people aged 18 or over in input order and copies each into a new Adult.
                return new Collection<Adult>(input.Where(p => p.Age >= 18).Select(p => new Adult { Name = p.Name, Age = p.Age }).ToList());
            }
        }

        public enum Conversion
        {
            /// <summary>
            /// Names the converter by assembly-qualified type name; '+' separates the nested class
            /// from PresenterTests, as in reflection type names.
            /// </summary>
            [UIConverter("Fendelor.Tests.PresenterTests+AdultConverter, Fendelor.Tests")] Adults,
            /// <summary>
            /// Carries no attribute, so no converter is chosen.
            /// </summary>
            None
        }

        class AdultView : IUIEntityConverterView<Adult>
        {
            public Collection<Adult> ConvertedEntities { get; set; }
        }

        [Fact]
        public void EntityConverterIsChosenByTheEnumAttribute()
        {
            AdultView view = new AdultView();
            UIEntityConverterPresenter<Person, Adult> presenter = new UIEntityConverterPresenter<Person, Adult>(view);
            // Of c 30, a 10 and b 20, only a is under 18, leaving c and b in input order.
            presenter.ConvertEntities(new Collection<Person>(People()), Conversion.Adults);
            Assert.Equal(new[] { "c", "b" }, view.ConvertedEntities.Select(a => a.Name));
            presenter.ConvertEntities(new Collection<Person>(People()), Conversion.None);
            // A member without UIConverter leaves ConvertedEntities null rather than an empty
            // collection.
            Assert.Null(view.ConvertedEntities);
        }
    }
}
