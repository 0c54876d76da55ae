/*
 * Holds named expression containers in a dictionary keyed by name and tells subscribers about
 * additions and removals through two events. Replace and rename are built as a remove followed by
 * an add, so subscribers see OnContainerRemoved and then OnContainerAdded. MaxLimitItems is
 * exposed through AllowToAddItems for callers to check, and AddContainer does not consult it. The
 * Settings property writes each container as a numbered group and rebuilds the dictionary from
 * such groups, and it raises no events while doing so.
 */
using ScreenerPanel.Serializer.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel
{
    internal class ScreenerContainersCache : ICustomizable
    {
        /// <summary>
        /// Keys are container names, and AddContainer copies the key onto container.Name so that
        /// the two agree.
        /// </summary>
        private readonly IDictionary<string, IExpressionContainer> cache;

        public IExpressionContainer[] Cache
        {
            get
            {
                // Returns a new array on each read, so changing the array leaves the dictionary
                // untouched.
                return this.cache.Values.ToArray();
            }
        }

        public bool HasItems => this.cache.Count > 0;

        public bool AllowToAddItems => this.cache.Count < MaxLimitItems;

        public int MaxLimitItems => 10;

        public event Action<IExpressionContainer> OnContainerAdded;
        public event Action<IExpressionContainer> OnContainerRemoved;

        public ScreenerContainersCache()
        {
            this.cache = new Dictionary<string, IExpressionContainer>();
        }

        public bool AddContainer(string name, IExpressionContainer container)
        {
            // A duplicate name returns false, keeps the existing container and raises no event.
            if (this.cache.ContainsKey(name))
                return false;

            container.Name = name;
            this.cache[name] = container;
            this.OnContainerAdded?.InvokeSafely(container);
            return true;
        }

        public bool ReplaceContainer(string name, IExpressionContainer container)
        {
            if (!this.cache.ContainsKey(name))
                return false;

            // The name is known to be present, so the removal fires OnContainerRemoved with the
            // old container and the following add then succeeds.
            this.RemoveContainer(name);

            return this.AddContainer(name, container);
        }

        /// <summary>
        /// If newName is already taken by another set, nothing changes and false is returned.
        /// </summary>
        public bool RenameContainer(string oldName, string newName)
        {
            // Renaming to the same name passes this check because the collision test is skipped
            // when oldName equals newName; the container is then removed and re-added, and both
            // events fire.
            if (!this.cache.ContainsKey(oldName) || (oldName != newName && this.cache.ContainsKey(newName)))
                return false;

            var currentContainer = this.cache[oldName];

            this.RemoveContainer(oldName);

            return this.AddContainer(newName, currentContainer);
        }

        public bool RemoveContainer(string name)
        {
            // The container is fetched before removal so that the event receives the removed
            // instance.
            if (!this.cache.TryGetValue(name, out IExpressionContainer container))
                return false;

            var isRemoved = this.cache.Remove(name);

            this.OnContainerRemoved?.InvokeSafely(container);

            return isRemoved;
        }

        #region Serialization

        public IList<SettingItem> Settings
        {
            get
            {
                var result = new List<SettingItem>();
                // The counter only makes group names unique (ContainerItem_0, ContainerItem_1,
                // ...), while the real name travels inside the group as ContainerName.
                int containerId = 0;
                foreach (var item in this.cache)
                    result.Add(new SettingItemGroup($"ContainerItem_{containerId++}", new List<SettingItem>(item.Value.ToSettingItems()) { new SettingItemString("ContainerName", item.Key) }));

                return result;
            }

            set
            {
                foreach (var item in value)
                {
                    // The prefix is matched anywhere in the name and ignores case, and items whose
                    // value is not a collection are skipped.
                    if (item.Name.Contains("ContainerItem_", StringComparison.InvariantCultureIgnoreCase) &&
                        item.Value is IList<SettingItem> asCollection)
                    {
                        try
                        {
                            var containerName = asCollection.GetItemByName("ContainerName") as SettingItemString;
                            if (containerName != null)
                            {
                                var container = asCollection.ToExpressionContainer();
                                // The indexer overwrites an entry with the same name and raises no
                                // event.
                                this.cache[containerName.Value.ToString()] = container;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A group that fails to convert is logged and skipped, and the
                            // remaining groups still load.
                            Core.Instance.Loggers.Log(ex, "ScreenerContainersCache: Settings set");
                        }
                    }
                }
            }
        }

        #endregion
    }
}
