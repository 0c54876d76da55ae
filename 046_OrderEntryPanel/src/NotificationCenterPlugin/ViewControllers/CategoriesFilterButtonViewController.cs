/*
 * Filter-menu button that lets the user choose which notification categories are shown. OnPopulate
 * builds one menu item per custom category plus a first item for the default category, and checks
 * each from the selectedCategories set. InitFiltrationCategories can prefill that set from saved
 * ids, while OnItemCheckedChanged and OnClearFilter keep it in step with the checkboxes.
 * UpdateFilterStatus writes the button caption from the checked count.
 */
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace NotificationCenterPlugin.ViewControllers;

internal sealed class CategoriesFilterButtonViewController : FilterButtonViewController
{
    /// <summary>
    /// Ids of the checked categories; null stands for the default category, whose menu item has a
    /// null Tag.
    /// </summary>
    private readonly HashSet<string> selectedCategories;

    public IEnumerable<string> FilteredCategories
    {
        get
        {
            // Returns the live set itself, so callers see later check changes.
            return this.selectedCategories;
        }
    }
 
    public CategoriesFilterButtonViewController(IHtmlBindable bindedObject, string elementId)
        : base(bindedObject, elementId)
    {
        this.selectedCategories = new HashSet<string>();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        var menuItems = NotificationCenterPlugin.NotificationsManager.CustomCategories.Select(category => new TableStringFilterMenuItem() { Key = category.Name, Tag = category.Id, IsChecked = this.selectedCategories.Contains(category.Id) }).ToList();
        menuItems.Insert(0, new TableStringFilterMenuItem() { Key = NotificationCenterPlugin.NotificationsManager.DefaultCategory.Name, Tag = null, IsChecked = this.selectedCategories.Contains(null) });

        // The default item is always present, so the button is enabled only when at least one
        // custom category exists.
        this.Enabled = menuItems.Count > 1;

        this.filterMenu.Items = menuItems;
        this.filterMenu.ColumnName = loc.key("Categories");

        this.UpdateFilterStatus();
    }

    public override void UpdateFilterStatus()
    {
        var itemsCount = this.filterMenu.Items.Count;
        var checkedItemsCount = this.filterMenu.Items.Where(c => c.IsChecked).Count();

        string name;
        // Checking none and checking all both read "All categories"; e.g. 2 of 5 checked shows
        // "2/5 Categories".
        if (checkedItemsCount == itemsCount || checkedItemsCount == 0)
        {
            name = loc._("All categories");
        }
        else
        {
            name = string.Format(loc._("{0}/{1} Categories"), checkedItemsCount.ToString(), itemsCount.ToString());
        }

        this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetValue, name);
    }

    internal void InitFiltrationCategories(IEnumerable<string> filteredCategoriesForSave)
    {
        // A null argument leaves the set unchanged; the ids are added to any already present.
        if (filteredCategoriesForSave == null)
            return;

        foreach (var id in filteredCategoriesForSave)
            this.selectedCategories.Add(id);
    }

    protected override void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
    {
        // A null Tag, which marks the default category item, adds or removes null from the set.
        var selectedCategoryId = menuItem.Tag as string;

        if (menuItem.IsChecked)
            this.selectedCategories.Add(selectedCategoryId);
        else
            this.selectedCategories.Remove(selectedCategoryId);

        base.OnItemCheckedChanged(menuItem);
    }

    protected override void OnClearFilter()
    {
        base.OnClearFilter();

        this.selectedCategories.Clear();
        // The set and every checkbox are cleared before listeners are told the filtration changed.
        this.filterMenu.Items.ForEach(i => i.IsChecked = false);
        this.OnFiltrationChanged();
    }
}
