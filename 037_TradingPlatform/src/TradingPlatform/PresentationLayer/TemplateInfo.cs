/*
 * Describes a saved user template as a plugin-list entry in the custom templates group. Its
 * favorite flag is not stored on the object: it is read from and written to the shared favorites
 * collection of the application's templates manager, keyed by Name. Removal and renaming are also
 * handed to that manager, and CompareTo sets where the entry sorts among other plugin entries.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Utils;

namespace TradingPlatform.PresentationLayer;

public class TemplateInfo : IPluginInfoBase, IComparable<IPluginInfoBase>, IPluginInfoBaseRemovable, IPluginInfoBaseRenamable
{
    public string Name { get; set; }
    public PluginGroup Group { get; set; }
    public string ShortName { get; set; }
    public string Title { get; set; }
    public string LocalizedTitle => Title;
    public bool IsFavorite
    {
        // The favorite state lives only in the manager's collection, so two TemplateInfo objects
        // with the same Name always report the same value.
        get => Application.Instance.TemplatesManager.FavoritesTemplates.Contains(Name);
        set
        {
            // Each branch checks Contains first, so setting true twice adds the name only once,
            // and setting false on a name that is not present does nothing.
            if (value)
            {
                if (!Application.Instance.TemplatesManager.FavoritesTemplates.Contains(Name))
                {
                    Application.Instance.TemplatesManager.FavoritesTemplates.Add(Name);
                }
            }
            else if (Application.Instance.TemplatesManager.FavoritesTemplates.Contains(Name))
            {
                Application.Instance.TemplatesManager.FavoritesTemplates.Remove(Name);
            }
        }
    }
    public Dictionary<string, object> CustomProperties { get; set; }
    public int SortIndex { get; set; }

    public TemplateInfo()
    {
        Group = PluginGroup.CustomTemplates;
        IsFavorite = false;
        CustomProperties = new Dictionary<string, object>();
        // Every new template starts with this one custom property set to true.
        CustomProperties.Add(NCore.ForCurrentVersion.NativeTraderReportsHistoryViewId, true);
    }

    public int CompareTo(IPluginInfoBase other)
    {
        // Order is group first, then SortIndex, then title. An empty or null title on this side
        // sorts before the other entry, and an empty title on the other side sorts after this one.
        int compareTo = Group.CompareTo(other.Group);
        if (compareTo != 0) return compareTo;

        compareTo = SortIndex.CompareTo(other.SortIndex);
        if (compareTo != 0) return compareTo;

        if (string.IsNullOrEmpty(Title)) return -1;
        if (string.IsNullOrEmpty(other.Title)) return 1;
        // Titles are compared ignoring case under the invariant culture.
        return new DotNetNaturalSortComparer(StringComparison.InvariantCultureIgnoreCase).Compare(Title, other.Title);
    }

    public void Remove()
    {
        Application.Instance.TemplatesManager.Delete(this);
    }

    public void Rename(Action updateAction)
    {
        Application.Instance.TemplatesManager.Rename(this, updateAction);
    }

    public string FileName { get; set; }
}
