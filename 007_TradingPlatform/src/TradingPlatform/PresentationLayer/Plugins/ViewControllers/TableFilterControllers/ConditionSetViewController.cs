/*
 * Shows and edits the condition groups of one alert's condition set, keeping the on-screen group
 * controllers in step with the AlertData group list. OnPopulate clears the items container and
 * rebuilds one ConditionGroupViewController per stored group. The add button and the empty-content
 * link both go through AddGroup, which updates the model and the view together. Group removal is
 * driven by each group controller's RemoveRequested event. After every add or remove, the empty
 * placeholder, the IF/OR labels and the add button's enabled state are recomputed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

public class ConditionSetViewController:TemplateViewController
{
    private const string toggleItemVisibility=$"toggle_item_visibility";

    private const string alertContext = $"Alert";

    private const string emptyContentSuffix = $"emptyContent";

    private const string addButtonSuffix = $"AddButton";

    private const string itemsSuffix = $"items";

    private const string openClass = $"open";

    private const string labelSuffix = $"label";

    private const string emptyContentTemplate = $"Alert:ConditionsEmptyContent";

    private const string emptyContentKey = $"$FComponent:EmptyContent";

    private const string emptyConnection = $"EmptyConnection";

    /// <summary>
    /// Upper bound on group controllers; AddGroupController ignores groups past this count and
    /// UpdateAddButtonEnability disables the add button at it.
    /// </summary>
    private const int maxGroups = 20;

    private readonly ButtonViewController addButton;

    /// <summary>
    /// Kept in display order: the first entry is labelled IF and every later one OR, so any
    /// reordering or removal must be followed by UpdateConditionTypes.
    /// </summary>
    public readonly List<ConditionGroupViewController> groupControllers;

    private readonly AlertData conditionSet;
    
    public readonly ButtonViewController collapserButton;

    private readonly LabelViewController emptyContentLabel;

    public event Action OnAdd;
    
    public event Action OnRemove;

    private bool isCollapsed;

    /// <summary>
    /// Writes to the page only when the value actually changes, mirroring the flag into the checked
    /// state of the element whose id is this controller's ElementId.
    /// </summary>
    private bool IsCollapsed
    {
        get => isCollapsed;
        set
        {
            if (isCollapsed != value)
            {
                isCollapsed = value;
                BindedObject.UpdateHtml(ElementId, isCollapsed ? HtmlAction.SetChecked : HtmlAction.RemoveChecked, String.Empty);
            }
        }
    }

    /// <summary>
    /// Child ids are built by appending a suffix to ElementId: for ElementId "cs1" they are
    /// "cs1AddButton", "cs1collapser" and "cs1emptyContent".
    /// </summary>
    public ConditionSetViewController(IHtmlBindable bindedObject, AlertData conditionSet, string templateName = $"conditions_list", string parentId = default) : base(bindedObject, templateName, parentId)
    {
        this.conditionSet = conditionSet;
        groupControllers = new List<ConditionGroupViewController>();
        addButton = new ButtonViewController(BindedObject, ElementId + $"AddButton");
        addButton.Click += AddButton_Click;
        collapserButton = new ButtonViewController(BindedObject, ElementId + $"collapser");
        emptyContentLabel = new LabelViewController(BindedObject, ElementId + $"emptyContent");
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();
        foreach (var pair in groupControllers)
        {
            pair.Initialize();
        }
        addButton.Initialize();
        collapserButton.Initialize();
        // The collapser click is subscribed here, after Initialize, whereas the add button's click
        // is wired in the constructor.
        collapserButton.Click += CollapserButton_Click;
        Localize();
    }

    public override void Localize()
    {
        base.Localize();
        addButton.Text = loc._("Alert:NewCondition");
        addButton.Tooltip = string.Format(loc._("Common:ClickForCreateComponent"), loc._("Alert:Condition"));
        emptyContentLabel.Text = loc._("StatisticsFilter:EmptyContent");
        collapserButton.Tooltip = loc._("Common:Collapse");
    }

    /// <summary>
    /// Rebuilds from scratch: the items container's HTML and the controller list are cleared before
    /// the model groups are re-added, so repeated populates do not duplicate rows.
    /// </summary>
    protected override void OnPopulate()
    {
        base.OnPopulate();
        BindedObject.UpdateHtml(ElementId + $"items", HtmlAction.SetInnerHtml, string.Empty);
        groupControllers.Clear();
        collapserButton.Populate();
        // AddGroupController raises OnAdd once per restored group, and any groups beyond the
        // twentieth are not shown.
        foreach (var pair in conditionSet.Groups)
        {
            AddGroupController(pair);
        }
        addButton.Populate();
        UpdateEmptyContent(!groupControllers.Any());
    }
    
    /// <summary>
    /// Pushes this controller's enabled state down to the add button and every group before the
    /// base update runs.
    /// </summary>
    protected override void UpdateEnability()
    {
        addButton.Enabled = Enabled;
        foreach (var pair in groupControllers)
        {
            pair.Enabled = Enabled;
        }
        base.UpdateEnability();
    }

    protected override void UnsubscribeEvents()
    {
        BindedObject.RemoveEventHandler($"collapser",  JavaScriptEvents.OnClick, EmptyContentButton_Click);
        base.UnsubscribeEvents();
    }

    private void CollapserButton_Click(object? sender, EventArgs e)
    {
        IsCollapsed = !IsCollapsed;
    }
    
    /// <summary>
    /// Each controller is initialized and populated into the items container before it gets its
    /// IF/OR label, and only then joins the list, so Any() here means "is not the first".
    /// </summary>
    private void AddGroupController(ConditionGroup group)
    {
        if (groupControllers.Count < maxGroups)
        {
            var groupController = new ConditionGroupViewController(BindedObject, group, conditionSet.Columns, conditionSet.TableDictionary, ElementId + $"items");
            groupController.RemoveRequested += GroupController_RemoveRequested;
            groupController.ValueChanged += GroupController_ValueChanged;
            groupController.Initialize();
            groupController.Populate();
            groupController.ConditionControllerType = groupControllers.Any()?ConditionControllerType.OR:ConditionControllerType.IF;
            groupControllers.Add(groupController);
            OnAdd?.Invoke();
        }
    }

    private void GroupController_ValueChanged(ViewController sender)
    {
        OnValueChanged(null);
    }

    private void AddButton_Click(object? sender, EventArgs e)
    {
        AddGroup();
    }

    /// <summary>
    /// Drops both the controller and its ConditionGroup from the model, then re-labels the rest so
    /// the new first group becomes IF.
    /// </summary>
    private void GroupController_RemoveRequested(ConditionGroupViewController groupController)
    {
        groupControllers.Remove(groupController);
        conditionSet.Groups.Remove(groupController.conditionGroup);
        UpdateEmptyContent(!groupControllers.Any());
        UpdateConditionTypes();
        UpdateAddButtonEnability();    
        OnRemove?.Invoke();
    }

    private void EmptyContentButton_Click(string? id, object args)
    {
        AddGroup();
    }

    /// <summary>
    /// All placeholder ids derive from one base, ElementId-emptyContentKey-emptyContentTemplate;
    /// the link appends "-EmptyConnection", and the removal path deletes that same base element and
    /// unhooks the same link handler.
    /// </summary>
    private void UpdateEmptyContent(bool isEmpty)
    {
        if (isEmpty)
        {
            BindedObject.InsertTemplate(emptyContentTemplate, $"{ElementId}-{emptyContentKey}-{emptyContentTemplate}", ElementId + $"items", HtmlInsertPosition.BeforeEnd);
            BindedObject.AddEventHandler($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}-{emptyConnection}", JavaScriptEvents.OnClick, EmptyContentButton_Click, true, $"EmptyContent_Button");
            BindedObject.UpdateHtml($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}-{emptyConnection}", HtmlAction.SetTooltip, loc._("Alert:ConditionCreate"));
            BindedObject.UpdateHtml($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}-{emptyConnection}", HtmlAction.SetInnerHtml, loc._("Alert:ConditionCreate"));
            // The label id appends labelSuffix directly, with no dash, unlike the link id above.
            BindedObject.UpdateHtml($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}{labelSuffix}", HtmlAction.SetInnerHtml, loc._("ComponentEditor:EmptyContent") + $"<br/>&nbsp;");
        }
        else
        {
            BindedObject.UpdateHtml($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}", HtmlAction.RemoveElement, string.Empty);
            BindedObject.RemoveEventHandler($"{ElementId}-{emptyContentKey}-{emptyContentTemplate}-{emptyConnection}", JavaScriptEvents.OnClick, EmptyContentButton_Click);
        }
    }
    
    /// <summary>
    /// Expands the list, creates a group holding one condition, registers it in both the view and
    /// the model, then refreshes the placeholder, labels and add-button state.
    /// </summary>
    private void AddGroup()
    {
        IsCollapsed = false;
        var group = new ConditionGroup();
        // conditionSet.Columns must be non-empty, since First throws InvalidOperationException on
        // an empty sequence.
        group.ConditionItems.Add(new ConditionItem()
        {
            Column = conditionSet.Columns.First(),
        });
        AddGroupController(group);
        conditionSet.Groups.Add(group);
        OnValueChanged(null);
        UpdateEmptyContent(false);
        UpdateConditionTypes();
        UpdateAddButtonEnability();
    }

    /// <summary>
    /// With three groups left after the first is removed, the loop sets all of them to OR and then
    /// the new first one back to IF; with none left it returns early.
    /// </summary>
    private void UpdateConditionTypes()
    {
        if (!groupControllers.Any())
        {
            return;
        }
        groupControllers.ForEach(a=>a.ConditionControllerType=ConditionControllerType.OR);
        groupControllers.First().ConditionControllerType = ConditionControllerType.IF;
    }

    private void UpdateAddButtonEnability()
    {
        // Example: at 19 groups the button stays enabled; the twentieth add disables it.
        addButton.Enabled = groupControllers.Count < maxGroups;
    }
}
