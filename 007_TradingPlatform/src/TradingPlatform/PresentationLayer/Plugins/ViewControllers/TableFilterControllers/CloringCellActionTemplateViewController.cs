/*
 * Edits a cell-coloring custom action with two color pickers and a column filter button. On
 * populate they read their state from settingsHolder, and each change writes back to it. The first
 * picker is labeled END and bound to END_COLOR, and the second is labeled START and bound to
 * START_COLOR. Selected columns are kept in the COLUMNS setting as a comma-separated list of
 * positions in the columns list, rebuilt from the checked menu items whenever filtration is
 * applied. Every write to settings is followed by OnValueChanged(null).
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

public class CloringCellActionTemplateViewController : CustomActionTemplateViewController
{
    private const string CloringElementName = "alert_coloring";
    private const string Color1ElementName = "color1";
    private const string Color2ElementName = "color2";
    private const string ColumnsElementName = "columns";

    private ColorPickerViewController _firstColorPickerViewController;
    private ColorPickerViewController _secondColorPickerViewController;

    protected ColumnFilterButtonViewController filterButton;

    /// <summary>
    /// List order defines the indexes saved in COLUMNS, so the same order is needed when loading as
    /// when saving.
    /// </summary>
    private List<ColumnBaseInformation> columns;

    public CloringCellActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, List<ColumnBaseInformation> columns, string parentId = null)
        : base(bindedObject, CloringElementName, actionType, actionWrapper, parentId)
    {
        // Child ids are this element's id plus a suffix, so each child binds to its own
        // sub-element of the template.
        _firstColorPickerViewController = new ColorPickerViewController(BindedObject, ElementId + Color1ElementName);
        _secondColorPickerViewController = new ColorPickerViewController(BindedObject, ElementId + Color2ElementName);
        filterButton = new ColumnFilterButtonViewController(BindedObject, ElementId + ColumnsElementName);
        this.columns = columns;
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        _firstColorPickerViewController.Initialize();
        _secondColorPickerViewController.Initialize();
        filterButton.Initialize();

        IsColoring = true;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        filterButton.Populate();
        _firstColorPickerViewController.Populate();
        _secondColorPickerViewController.Populate();

        _firstColorPickerViewController.Text = Localization.Localization.END;
        _secondColorPickerViewController.Text = Localization.Localization.START;

        // Colors are stored as ARGB integers. A stored 0 (transparent black) is shown as
        // Color.Empty, and Color.Empty.ToArgb() saves back as 0, so an unset color round-trips as
        // empty.
        var start = Color.FromArgb((int)settingsHolder[Localization.Localization.START_COLOR].Value);
        if (start == Color.FromArgb(0, 0, 0, 0))
        {
            start = Color.Empty;
        }

        _secondColorPickerViewController.Color = start;

        var end = Color.FromArgb((int)settingsHolder[Localization.Localization.END_COLOR].Value);
        if (end == Color.FromArgb(0, 0, 0, 0))
        {
            end = Color.Empty;
        }

        _firstColorPickerViewController.Color = end;

        // For example "0,2," parses to [0, 2]. RemoveEmptyEntries drops the empty entry left by
        // the writer's trailing comma, and a non-numeric entry makes int.Parse throw.
        var selectedColumnIndexes = settingsHolder[Localization.Localization.COLUMNS].Value.ToString().Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => int.Parse(x)).ToList();

        var isNotSelected = false;
        foreach (var column in columns)
        {
            var colIndex = columns.IndexOf(column);

            var newMenuItem = new TableStringFilterMenuItem()
            {
                Key = column.Name,
                IsChecked = selectedColumnIndexes.Contains(colIndex)
            };

            filterButton.filterMenu.Items.Add(newMenuItem);
            if (newMenuItem.IsChecked)
            {
                // The flag turns true once any column is checked, so the fallback below runs only
                // when none is.
                isNotSelected = true;
            }
        }

        // With no saved selection, the first column is checked and saved at once. For example, an
        // empty COLUMNS with columns A, B, C becomes "0,". With no columns, nothing is checked.
        if (!isNotSelected && filterButton.filterMenu.Items.Any())
        {
            filterButton.filterMenu.Items.First().IsChecked = true;
            filterButton_AplyFiltration();
        }

        filterButton.UpdateFilterStatus();
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        _firstColorPickerViewController.ValueChanged += _firstColorPickerViewController_ValueChanged;
        _secondColorPickerViewController.ValueChanged += _secondColorPickerViewController_ValueChanged;
        filterButton.AplyFiltration += filterButton_AplyFiltration;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        _firstColorPickerViewController.ValueChanged -= _firstColorPickerViewController_ValueChanged;
        _secondColorPickerViewController.ValueChanged -= _secondColorPickerViewController_ValueChanged;
        filterButton.AplyFiltration -= filterButton_AplyFiltration;
    }

    public override void Dispose()
    {
        _firstColorPickerViewController.Dispose();
        _secondColorPickerViewController.Dispose();
        filterButton.Dispose();

        base.Dispose();
    }

    /// <summary>
    /// Rebuilds COLUMNS from scratch in menu order by looking up each checked item's key by name in
    /// columns and appending its index and a comma. For example, checking A and C of A, B, C gives
    /// "0,2,". If two columns share a name the first index is used, and an unmatched key yields -1.
    /// </summary>
    private void filterButton_AplyFiltration()
    {
        var builder = new StringBuilder();
        foreach (var item in filterButton.filterMenu.Items)
        {
            if (item.IsChecked)
            {
                var index = columns.FindIndex(x => x.Name == item.Key);
                builder.Append(index.ToString() + ',');
            }
        }

        settingsHolder[Localization.Localization.COLUMNS].Value = builder.ToString();
        OnValueChanged(null);
    }

    private void _firstColorPickerViewController_ValueChanged(ViewController controller)
    {
        settingsHolder[Localization.Localization.END_COLOR].Value = _firstColorPickerViewController.Color.ToArgb();
        OnValueChanged(null);
    }

    private void _secondColorPickerViewController_ValueChanged(ViewController controller)
    {
        settingsHolder[Localization.Localization.START_COLOR].Value = _secondColorPickerViewController.Color.ToArgb();
        OnValueChanged(null);
    }

    protected class ColumnFilterButtonViewController : FilterButtonViewController
    {
        protected override string MainElementId => ElementId;

        public ColumnFilterButtonViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {

        }

        /// <summary>
        /// Shows, for example, "2 OF 5 SELECTED" with localized words in the value element,
        /// counting checked items against all menu items.
        /// </summary>
        public override void UpdateFilterStatus()
        {
            var visibleCount = filterMenu.Items.Where(x => x.IsChecked).Count();
            var totalCount = filterMenu.Items.Count;

            var innerHtml = $"{visibleCount} {Localization.Localization.OF} {totalCount} {Localization.Localization.SELECTED}";
            BindedObject.UpdateHtml(ValueId, HtmlAction.SetInnerHtml, innerHtml);
        }

        public void Hide()
        {
            // Hides the whole button element, not just its value text.
            BindedObject.UpdateHtml(MainElementId, HtmlAction.SetAttributeStyle, "display:none");
        }
    }
}
