/*
 * Shows the list of custom hotkeys held by a CustomHotkeysContainer and keeps it in step with that
 * container. OnInitialize builds one editor controller for each existing hotkey. After that, the
 * container's added and removed events create or dispose matching controllers and raise
 * OnControllerAdd or OnControllerRemove. The add button opens a type picker, and the chosen entry
 * asks the container for a new hotkey. Edits made in any editor are passed back to the container's
 * AddCustomHotkey overload. After each change, UpdateState disables the add button when the
 * container is full and marks the actions element when it is empty.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys;

#region Usings

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Lookups;

#endregion

/// <summary>
/// View controller that shows the collection of custom hotkeys.
/// </summary>
internal partial class CustomHotkeysViewController : TemplateViewController
{
    /// <summary>
    /// The container that supplies the hotkeys, receives new ones and reports additions and
    /// removals; every handler in this class works through it.
    /// </summary>
    private readonly CustomHotkeysContainer apply;

    /// <summary>
    /// Title label
    /// </summary>
    protected readonly LabelViewController titleLabel;

    /// <summary>
    /// Warning label
    /// </summary>
    protected readonly LabelViewController warningLabel;

    /// <summary>
    /// Add button
    /// </summary>
    protected readonly ButtonViewController addButton;

    /// <summary>
    /// Collapse button
    /// </summary>
    protected readonly ButtonViewController collapseButton;

    /// <summary>
    /// Event is raised when controller for new custom hotkey is added to the end of the controller collection.
    /// </summary>
    public event Action<CustomHotkeyViewController> OnControllerAdd;

    /// <summary>
    /// The event is raised when controller is removed from the controller collection.
    /// </summary>
    public event Action<CustomHotkeyViewController> OnControllerRemove;

    /// <summary>
    /// These are nullable so the first assignment, true or false, always differs from null and
    /// pushes its CSS class to the HTML; later assignments of the same value are skipped.
    /// </summary>
    private bool? collapsed;
    private bool? empty;

    /// <summary>
    /// Is container of custom hotkeys collapsed
    /// </summary>
    public bool IsCollapsed
    {
        get
        {
            return collapsed.GetValueOrDefault();
        }

        set
        {
            if (collapsed == value)
            {
                return;
            }

            collapsed = value;
            BindedObject.UpdateHtml(ElementId, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "collapsed");
        }
    }

    /// <summary>
    /// Is the container empty
    /// </summary>
    public bool IsEmpty
    {
        get
        {
            return empty.GetValueOrDefault();
        }
        private set
        {
            if (empty == value)
            {
                return;
            }

            empty = value;
            // The empty class goes on the separate {ElementId}_actions element, not on the main
            // element.
            BindedObject.UpdateHtml($"{ElementId}_actions", value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "empty");
        }
    }

    /// <summary>
    /// All controllers
    /// </summary>
    internal List<CustomHotkeyViewController> Controllers { get; private set; }

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="bindedObject">HTML bindable object</param>
    /// <param name="customHotkeysContainer">Custom hotkeys container</param>
    /// <param name="id">Controller id</param>
    public CustomHotkeysViewController(IHtmlBindable bindedObject, CustomHotkeysContainer customHotkeysContainer, string id = null)
        : base(bindedObject, "CustomHotkeysViewController", id)
    {
        apply = customHotkeysContainer;
        // Keeps the order in which hotkeys arrive: the initial ones in container order, later ones
        // appended at the end.
        Controllers = new List<CustomHotkeyViewController>();

        titleLabel = new LabelViewController(bindedObject, $"{ElementId}_label");
        warningLabel = new LabelViewController(bindedObject, $"{ElementId}_warning");
        addButton = new ButtonViewController(bindedObject, $"{ElementId}_add");
        collapseButton = new ButtonViewController(bindedObject, $"{ElementId}_collapse");

        // Because collapsed starts as null, this first assignment always sends RemoveClass for
        // collapsed, so the list starts expanded.
        IsCollapsed = false;
    }

    #region Life-cycle

    /// <inheritdoc />
    protected override void OnInitialize()
    {
        base.OnInitialize();

        titleLabel.Initialize();
        addButton.Initialize();
        collapseButton.Initialize();

        // Each controller comes back from CreateController already initialized, populated and
        // subscribed to DataChanged.
        foreach (var info in apply.CustomHotkeys)
        {
            var controller = CreateController(info.CustomHotkeyInfo);
            Controllers.Add(controller);
        }
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        titleLabel.Populate();
        addButton.Populate();
        collapseButton.Populate();

        // Sets the add button and the empty marker from the container's current state once the
        // child controls are populated.
        UpdateState();
    }

    /// <inheritdoc />
    protected override void SubscribeEvents()
    {
        apply.OnCustomHotkeyAdded += Container_CustomHotkeyAdded;
        apply.OnCustomHotkeyRemoved += Container_CustomHotkeyRemoved;
        addButton.Click += AddButton_Click;
        collapseButton.Click += CollapseButton_Click;
    }

    /// <inheritdoc />
    protected override void UnsubscribeEvents()
    {
        apply.OnCustomHotkeyAdded -= Container_CustomHotkeyAdded;
        apply.OnCustomHotkeyRemoved -= Container_CustomHotkeyRemoved;
        addButton.Click -= AddButton_Click;
        collapseButton.Click -= CollapseButton_Click;
    }

    /// <inheritdoc />
    public override void Localize()
    {
        base.Localize();

        titleLabel.Text = loc._("CUSTOM HOTKEYS");
        warningLabel.Text = loc._("The maximum number of custom hotkeys reached.");
    }
    #endregion

    #region IDisposable Support
    /// <inheritdoc />
    public override void Dispose()
    {
        // Each child editor is detached and disposed before the list is cleared, and only then are
        // this controller's own buttons and base disposed.
        foreach (var controller in Controllers)
        {
            DisposeController(controller);
        }

        Controllers.Clear();

        titleLabel.Dispose();
        addButton.Dispose();
        collapseButton.Dispose();
        base.Dispose();

    }
    #endregion

    #region Buttons
    private void AddButton_Click(object a, EventArgs b)
    {
        // The button shows as checked while the picker opens; OnPluginOpened clears it again
        // through CommandCallback.
        addButton.Checked = true;
        var location = addButton.Bounds;

        var items = new List<ComboItem>();
        // Builds one combo item for each supported type, with the enum value as the item value.
        // Each lambda captures its own loop variable, so picking an item adds a hotkey of exactly
        // that type.
        foreach (CustomHotkeysType t in apply.SupportedCustomHotkeys)
        {
            items.Add(new ComboItem(t.GetDescription(), (int)t) { Action = () => AddCustomHotkey(t) });
        }

        // Places the picker at the button's left edge, just below it, with the button's size as
        // its minimum width. For example, bounds X 40, Y 100, height 20 put it at (40, 120).
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "OrderTypesSelect",
            Parameters = new PluginParameters("customWindow", items)
                .Add("location", new Point(location.X, location.Bottom))
                .Add("MinimumWidth", location.Size),
            CommandCallback = OnPluginOpened
        });
    }

    private void Controller_DataChanged(CustomHotkeyInformation a)
    {
        // An edit in any child editor hands its updated information to the container's
        // AddCustomHotkey overload that takes information.
        AddCustomHotkey(a);
    }

    private void CollapseButton_Click(object a, EventArgs b)
    {
        IsCollapsed = !IsCollapsed;
    }
    #endregion

    #region Custom hotkeys 
    private void Container_CustomHotkeyAdded(CustomHotkey a)
    {
        // Appends the new editor, announces it, refreshes the add button and empty marker, then
        // expands the list so the new entry is visible.
        var hotkeyController = CreateController(a.CustomHotkeyInfo);
        Controllers.Add(hotkeyController);

        OnControllerAdd?.Invoke(hotkeyController);

        UpdateState();

        IsCollapsed = false;
    }

    private void Container_CustomHotkeyRemoved(CustomHotkey a)
    {
        // Finds the editor by hotkey Id; if none matches, nothing is removed, but the state is
        // still refreshed.
        var controller = Controllers.FirstOrDefault(c => c.HotkeyInformation.Id == a.CustomHotkeyInfo.Id);

        if (controller != null)
        {
            // The controller is disposed and removed before OnControllerRemove fires, so
            // subscribers receive one that is already disposed and no longer in Controllers.
            DisposeController(controller);
            Controllers.Remove(controller);

            OnControllerRemove?.Invoke(controller);
        }

        UpdateState();
    }

    private void AddCustomHotkey(CustomHotkeysType a)
    {
        apply.AddCustomHotkey(a);
    }

    private void AddCustomHotkey(CustomHotkeyInformation a)
    {
        apply.AddCustomHotkey(a);
    }

    private bool DisposeController(CustomHotkeyViewController a)
    {
        // Null gives false and does nothing. Otherwise the DataChanged handler added in
        // CreateController is detached before disposal, so a disposed editor no longer reaches the
        // container.
        if (a == null)
        {
            return false;
        }

        a.DataChanged -= Controller_DataChanged;
        a.Dispose();
        return true;
    }

    private void UpdateState()
    {
        addButton.Enabled = !apply.IsFull;
        IsEmpty = apply.IsEmpty;
    }

    private CustomHotkeyViewController CreateController(CustomHotkeyInformation a)
    {
        // Every editor gets the same id prefix; for example, ElementId "list" gives
        // "list_hotkey_".
        var id = ElementId + "_hotkey_";

        // Each arm needs both the hotkey type and the matching information class. If the type is
        // known but the information object is of another class, or the type has no arm, the plain
        // CustomHotkeyViewController is used. The three open-plugin types share one arm, and its
        // when clause applies to all three.
        CustomHotkeyViewController viewController = a.HotkeyType switch
        {
            CustomHotkeysType.RunStrategy when a is RunStrategyCustomHotkeyInformation rhi => new 난.RunStrategyHotkeyItemViewController(BindedObject, rhi, id),
            CustomHotkeysType.ChangeSymbol when a is ChangeSymbolCustomHotkeyInformation chi => new ChangeSymbolCustomHotkeyViewController(BindedObject, chi, id),
            CustomHotkeysType.OpenTemplate when a is OpenTemplateCustomHotkeyInformation oth => new 냤.OpenTemplateHotkeyItemViewController(BindedObject, oth, id),
            CustomHotkeysType.AddIndicator when a is AddIndicatorCustomHotkeyInformation aih => new AddIndicatorCustomHotkeyViewController(BindedObject, aih, id),
            CustomHotkeysType.ApplySymbolList when a is ApplySymbolListCustomHotkeyInformation asi => new ApplySymbolListCustomHotkeyViewController(BindedObject, asi, id),
            CustomHotkeysType.OpenPlugin or CustomHotkeysType.OpenBuyOEPlugin or CustomHotkeysType.OpenSellOEPlugin when a is OpenPluginCustomHotkeyInformation opi => new 냤.OpenPluginHotkeyItemViewController(BindedObject, opi, id),
            CustomHotkeysType.ApplyAggregation when a is ApplyAggregationCustomHotkeyInformation apa => new ApplyAggregationCustomHotkeyViewController(BindedObject, apa, id),
            CustomHotkeysType.PlaceCustomOrder when a is PlaceOrderCustomHotkeyInformation pca => new 냤.PlaceOrderHotkeyItemViewController(BindedObject, pca, id),
            CustomHotkeysType.ApplyDrawingTool when a is ApplyDrawingToolCustomHotkeyInformation adc => new 냤.ApplyDrawingToolHotkeyItemViewController(BindedObject, adc, id),
            CustomHotkeysType.SwitchWorkspace when a is SwitchWorkspaceCustomHotkeyInformation swa => new 냤.SwitchWorkspaceHotkeyViewController(BindedObject, swa, id),
            _ => new CustomHotkeyViewController(BindedObject, a, "CustomHotkeyViewController", id)
        };

        // Populate runs before DataChanged is subscribed, so any DataChanged raised during
        // population does not reach Controller_DataChanged.
        viewController.Initialize();
        viewController.Populate();
        viewController.DataChanged += Controller_DataChanged;
        return viewController;
    }

    private void OnPluginOpened(IPlugin a)
    {
        // Runs once the picker plugin has opened and ends the checked look set in AddButton_Click.
        addButton.Checked = false;
    }
    #endregion
}
