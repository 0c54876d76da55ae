/*
 * Holds order-entry templates in one shared, thread-safe dictionary keyed by template name, with a
 * limit of 50 that AllowToAddItems reports. Add, replace, rename and remove return false instead
 * of throwing when the name state does not fit the request, and AddTemplate itself does not
 * consult the limit. The Settings property writes each template as a group named
 * "OrderTemplateGroupItem" and, on load, rebuilds templates from such groups and merges them into
 * the existing entries.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using OrderEntryPanel.Models;
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.Business
{
    internal sealed class OrderEntryTemplateCache : ICustomizable
    {
        private static OrderEntryTemplateCache instance;

        private readonly ConcurrentDictionary<string, OrderEntryTemplate> cache;

        public static OrderEntryTemplateCache Instance
        {
            get
            {
                // The null check and creation happen under one lock, so concurrent first calls
                // create a single shared instance.
                lock (typeof(OrderEntryTemplateCache))
                {
                    if (instance == null)
                    {
                        instance = new OrderEntryTemplateCache();
                    }
                }
                return instance;
            }
        }

        public IDictionary<string, OrderEntryTemplate> Cache
        {
            get
            {
                // Returns a copy of the dictionary, so adding or removing keys on the result
                // leaves the cache unchanged.
                Dictionary<string, OrderEntryTemplate> result = new Dictionary<string, OrderEntryTemplate>(cache);
                return result;
            }
        }

        public bool HasItems
        {
            get
            {
                bool result = cache.Any();
                return result;
            }
        }

        public bool AllowToAddItems
        {
            get
            {
                bool result = cache.Count < MaxLimitItems;
                return result;
            }
        }

        public int MaxLimitItems => 50;

        public OrderEntryTemplateCache()
        {
            cache = new ConcurrentDictionary<string, OrderEntryTemplate>();
        }

        public bool AddTemplate(OrderEntryTemplate item)
        {
            // TryAdd keeps the existing template and returns false when the name is already taken.
            bool result = cache.TryAdd(item.Name, item);
            return result;
        }

        public bool ReplaceTemplate(string name, OrderEntryTemplate item)
        {
            // Only an existing key is replaced; the entry is stored under the given name whatever
            // the new item's own Name is.
            if (!cache.ContainsKey(name))
            {
                return false;
            }
            cache[name] = item;
            return true;
        }

        public bool RenameTemplate(string oldName, string newName)
        {
            // Renaming to the same name passes this check, and renaming onto another existing name
            // fails before anything is removed.
            if (oldName != newName && cache.ContainsKey(newName))
            {
                return false;
            }
            // Remove existing item by old name
            if (!cache.TryRemove(oldName, out OrderEntryTemplate item))
            {
                return false;
            }
            // Name is changed before re-adding so the new key and the template's Name match.
            item.Name = newName;
            bool result = cache.TryAdd(item.Name, item);
            return result;
        }

        public bool RemoveTemplate(string name)
        {
            bool result = cache.TryRemove(name, out OrderEntryTemplate _);
            return result;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var list = cache.Values
                    .Select(item => new SettingItemGroup("OrderTemplateGroupItem", item.Settings) as SettingItem)
                    .ToList();

                return list;
            }
            set
            {
                foreach (SettingItem childItem in value)
                {
                    // The setter never clears the cache: templates rebuilt from settings overwrite
                    // entries with the same name, and other entries stay.
                    if (childItem.Name.Contains("OrderTemplateGroupItem"))
                    {
                        if (childItem.Value is IList<SettingItem> settings)
                        {
                            var template = new OrderEntryTemplate() { Settings = settings, };
                            cache[template.Name] = template;
                        }
                    }
                }
            }
        }
    }
}
