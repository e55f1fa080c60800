/*
 * Keeps a tree of "Item" elements under an "Items" root and shares it through
 * CacheManager.CacheProvider, keyed by the persistent-state key joined to the state id. The
 * constructor loads or creates the tree once. After that, PersistenceXElement returns that same
 * element, and subclasses edit it through coreGetItemPersistenceState and SetXElementAttribute. If
 * the cache has no entry, loading stores a fresh empty root; if there is no provider, the tree
 * lives only in this instance. Items are matched by ordinal comparison of their id and parentId
 * attribute text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Fendelor.Caching
{
    /// <summary>
    /// Keeps an "Items" XElement in the cache under the key persistentStateKey + StateId.
    /// Subclasses add "Item" children, each keyed by id and parentId.
    /// </summary>
    public abstract class PersistenceStateBase
    {
        /// <summary>
        /// A null value means not yet loaded. loadPersistenceState fills it once and nothing resets
        /// it, so later changes to the cache entry are not seen by this instance.
        /// </summary>
        private XElement _persistenceXElement = null;
        /// <summary>
        /// This key is joined to _stateId with no separator to form the cache key, so "cart" and
        /// "42" give "cart42".
        /// </summary>
        private string _persistentStateKey;
        private string _stateId;
        protected XElement PersistenceXElement
        {
            get
            {
                // Loads the element lazily. Without a cache provider the element is kept by this
                // instance alone.
                return loadPersistenceState();
            }
        }
        public string StateId
        {
            get
            {
                return _stateId;
            }
        }
        /// <summary>
        /// True only when the root holds at least one Item child. The empty "Items" root that
        /// loading creates counts as no state.
        /// </summary>
        public bool HasState
        {
            get
            {
                XElement pState = PersistenceXElement;
                return pState != null && pState.Elements("Item").Count() > 0;
            }
        }

        /// <summary>
        /// Each instance gets a fresh GUID as its state id, so it will not match entries stored
        /// under earlier ids. The two-argument constructor reattaches to a known id.
        /// </summary>
        public PersistenceStateBase(string persistentStateKey) : this(persistentStateKey, Guid.NewGuid().ToString())
        {
        }
        
        public PersistenceStateBase(string persistentStateKey, string stateId)
	    {
            _persistentStateKey = persistentStateKey;
		    _stateId = stateId;
            // Loading here means a missing cache entry is written at construction, as an empty
            // Items root under the key.
            loadPersistenceState();
	    }
        
        /// <summary>
        /// The body runs only while the field is null. A cached value is cast straight to XElement,
        /// so any other type stored under the same key throws InvalidCastException here.
        /// </summary>
        private XElement loadPersistenceState()
        {
            if (this._persistenceXElement == null)
            {
                if (CacheManager.CacheProvider != null)
                {
                    string key = _persistentStateKey + StateId;
                    object existingValue = CacheManager.CacheProvider.Get(key);
                    if (existingValue != null)
                    {
                        this._persistenceXElement = (XElement)existingValue;
                    }
                    else
                    {
                        this._persistenceXElement = new XElement("Items");
                        // No entry exists yet and the field is now non-null, so
                        // savePersistenceState takes its Set branch and stores the empty root.
                        savePersistenceState();
                    }
                }
                else
                {
                    this._persistenceXElement = new XElement("Items");
                }
            }
            return this._persistenceXElement;
        }

        /// <summary>
        /// When an entry exists, an empty or null tree removes it and any other tree overwrites it.
        /// When none exists, a non-null tree is stored even if empty, which is how the root made
        /// during loading reaches the cache.
        /// </summary>
        private void savePersistenceState()
        {
            if (CacheManager.CacheProvider != null)
            {
                //save anew
                string key = _persistentStateKey + StateId;
                object existingValue = CacheManager.CacheProvider.Get(key);
                if (existingValue != null)
                {
                    if (_persistenceXElement == null || _persistenceXElement.Elements("Item").Count() == 0)
                    {
                        //no more items, remove it.		
                        CacheManager.CacheProvider.Remove(key);
                    }
                    else
                    {
                        //set it.
                        CacheManager.CacheProvider.Set(key, _persistenceXElement);
                    }
                }
                else
                {
                    //save if it's not null
                    if (this._persistenceXElement != null)
                    {
                        CacheManager.CacheProvider.Set(key, this._persistenceXElement);
                    }
                }
            }
        }

        /// <summary>
        /// Overwrites an existing attribute's value or adds a new attribute; a null item is
        /// ignored. A null attributeValue throws ArgumentNullException on both paths.
        /// </summary>
        protected static void SetXElementAttribute(XElement item, string attributeName, object attributeValue)
        {
            if (item != null)
            {
                if (item.Attribute(attributeName) != null)
                {
                    item.Attribute(attributeName).SetValue(attributeValue);
                }
                else
                {
                    item.Add(new XAttribute(attributeName, attributeValue));
                }
            }
        }

        /// <summary>
        /// Returns the Item whose id text equals entityId.ToString() and whose parentId matches; a
        /// null parentEntityId matches only an empty parentId. With entityId 7 and no parent,
        /// id="7" parentId="" is found. Returns null when nothing matches and createIfNotExists is
        /// false. A created element is added only to the in-memory tree, since nothing here calls
        /// savePersistenceState. Every Item must carry both id and parentId, or reading Value
        /// throws NullReferenceException.
        /// </summary>
        protected XElement coreGetItemPersistenceState(object entityId, object parentEntityId, bool createIfNotExists)
        {
            XElement itemState = null;
            XElement pState = PersistenceXElement;
            var state =
                from ele in pState.Elements("Item")
                where
                     string.Compare(ele.Attribute("id").Value, entityId.ToString(), StringComparison.Ordinal) == 0
                     && ((parentEntityId == null && ele.Attribute("parentId").Value.Length == 0) || (parentEntityId != null && string.Compare(ele.Attribute("parentId").Value, parentEntityId.ToString(), StringComparison.Ordinal) == 0))
                select ele;
            // Single throws if two Items share the same id and parentId. The creation path below
            // cannot add a duplicate, because it runs only when no match was found.
            if (state.Count() > 0)
            {
                itemState = state.Single();
            }
            else if (createIfNotExists)
            {
                // A null parent is stored as empty strings for both parent attributes, so a later
                // lookup with a null parent finds this element.
                itemState = new XElement("Item"
                    , new XAttribute("idTypeName", entityId.GetType().FullName)
                    , new XAttribute("id", entityId)
                    , new XAttribute("parentIdTypeName", parentEntityId != null ? parentEntityId.GetType().FullName : string.Empty)
                    , new XAttribute("parentId", parentEntityId != null ? parentEntityId : string.Empty)
                    );
                pState.Add(itemState);
            }
            return itemState;
        }

    }
}
