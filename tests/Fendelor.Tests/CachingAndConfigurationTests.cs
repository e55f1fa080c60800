/*
 * Checks three configured services through the classes in Fakes.cs: grid persistence state kept in
 * the cache provider, user settings keyed by the chain of configurable controls, and resource
 * expressions resolved by the resource provider. The first test depends on the configured provider
 * being MemoryCacheProvider, so two GridState objects with one state id share the stored state.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using Fendelor.Caching;
using Fendelor.Configuration;
using Fendelor.ResourceConfiguration;
using Xunit;

namespace Fendelor.Tests
{
    public class CachingAndConfigurationTests
    {
        class GridState : PersistenceStateBase
        {
            public GridState(string stateId) : base("grid", stateId) { }
            /// <summary>
            /// Exposes the protected item lookup and attribute setter so the test can call them.
            /// </summary>
            public XElement Item(object id, object parentId, bool create) { return coreGetItemPersistenceState(id, parentId, create); }
            public void Expand(XElement item) { SetXElementAttribute(item, "expanded", true); }
        }

        [Fact]
        public void PersistenceStateIsKeptInTheConfiguredCache()
        {
            Assert.IsType<MemoryCacheProvider>(CacheManager.CacheProvider);
            GridState state = new GridState("s1");
            // With create false, a missing item gives null and is not added.
            Assert.Null(state.Item(5, null, false));
            state.Expand(state.Item(5, null, true));

            // A new object with the same id sees the expanded item, so the state lives in the
            // cache and not in the instance; parent 1 names a different item, which stays absent.
            GridState again = new GridState("s1");
            Assert.True(again.HasState);
            Assert.Equal("true", (string)again.Item(5, null, false).Attribute("expanded"));
            Assert.Null(again.Item(5, 1, false));
        }

        [Fact]
        public void UserSettingsAreKeyedByTheConfigurableControlChain()
        {
            Control root = new Control();
            Control grid = new Control { Parent = root, UserConfigurationKey = "Orders" };
            Control cell = new Control { Parent = grid };
            MemoryUserConfiguration provider = (MemoryUserConfiguration)UserConfigurationManager.ConfigurationProvider;

            // The cell has no key of its own, so the setting is stored under its nearest keyed
            // ancestor: the type's full name, the grid's key "Orders" and the action, joined by
            // underscores.
            provider.SetConfig(cell, UserConfigurationAction.RowCount, "25");
            Assert.Equal("25", provider.Values["Fendelor.Tests.Control_Orders_RowCount"]);
            Assert.Equal("25", provider.GetConfig(grid, UserConfigurationAction.RowCount));

            provider.SetUserSettingsBatch(grid, new Dictionary<UserConfigurationAction, string>
            {
                { UserConfigurationAction.AutoLoad, "true" },
                { UserConfigurationAction.CopyMode, null }
            });
            // A null value leaves its item with only a key attribute.
            Assert.Equal("<items><item key=\"Fendelor.Tests.Control_Orders_AutoLoad\" value=\"true\" /><item key=\"Fendelor.Tests.Control_Orders_CopyMode\" /></items>", provider.LastBatch);

            // The root has no key and no keyed ancestor, so no settings key can be built.
            Assert.Throws<System.Exception>(() => provider.GetConfig(root, UserConfigurationAction.RowCount));
        }

        [Fact]
        public void ResourceExpressionsAreLookedUpWithDefaultsAndMarkers()
        {
            Assert.True(ResourceBase.IsProviderAvailable);
            Assert.Equal("Welcome", new CustomResource("Page").GetResource("Title"));
            // Space after the colon is trimmed; a third part is a default, used only when the
            // resource is missing.
            Assert.Equal("Welcome", ResourceBase.GetResourceFromExpression("$resources: Page, Title"));
            Assert.Equal("Welcome", ResourceBase.GetResourceFromExpression("$resources:Page, Title, Hello"));
            Assert.Equal("Hello", ResourceBase.GetResourceFromExpression("$resources:Page, Missing, Hello"));
            Assert.Equal("[NOT FOUND]", ResourceBase.GetResourceFromExpression("$resources:Page,Missing"));
            Assert.Equal("[ARG-EXCEPTION]", ResourceBase.GetResourceFromExpression("$resources:PageTitle"));
            Assert.Equal("plain text", ResourceBase.GetResourceFromExpression("plain text"));
        }
    }
}
