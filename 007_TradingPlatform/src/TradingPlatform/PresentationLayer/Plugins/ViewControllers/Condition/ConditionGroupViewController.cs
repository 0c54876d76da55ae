/*
 * Edits one group of condition rows bound to a ConditionSet, keeping one
 * ConditionItemViewController per ConditionItem in the same order as the model's list. Populating
 * rebuilds the rows from the model. The add button appends a new item whose first operand comes
 * from the shared operand list, up to a cap. Removing the last row makes the group remove and
 * dispose itself and raise RemoveRequested. ConditionControllerType picks the label and CSS
 * classes of the first row, and Initialize is expected to run before Populate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.Condition;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition;
using ConditionItem = TradingPlatform.BusinessLayer.Settings.Condition.ConditionItem; // the table filter's ConditionItem (Plugins) would hide the model's row

public sealed class ConditionGroupViewController : TemplateViewController
{
    /// <summary>
    /// Cap on rows in one group: OnAddButtonClick checks it against the model count, and
    /// UpdateAddButtonEnability checks it against the controller count.
    /// </summary>
    private const int MaxConditionItems = 20;
    private const string    ConditionGroupId = "conditionGroup";
    /// <summary>
    /// Edited in place: rows added or removed here change ConditionItems directly.
    /// </summary>
    public ConditionSet ConditionGroup;
    private readonly ButtonViewController addButton;
    /// <summary>
    /// Kept parallel to ConditionGroup.ConditionItems, so both counts move together on every add
    /// and remove.
    /// </summary>
    private readonly List<ConditionItemViewController> itemControllers;
    private ConditionControllerType conditionControllerType;
    private readonly List<ConditionOperandBase> operands;
    private const string    AddButtonSuffix = "add";
    private const string    ConditionItemsSuffix = "conditionItems";
    private const string    IfLabel = "if";
    private const string    OrLabel = "or";

    public event Action<ConditionGroupViewController> RemoveRequested;

    public ConditionControllerType ConditionControllerType
    {
        get => conditionControllerType;
        // Setting the type relabels the existing rows at once, so a change after populating takes
        // effect without a rebuild.
        set
        {
            conditionControllerType = value;
            UpdateLabels();
        }
    }

    public ConditionGroupViewController(IHtmlBindable bindedObject, ConditionSet conditionGroup, List<ConditionOperandBase> operands, string parentId = null)
            : base(bindedObject, g.qf.냞넑(), parentId)
    {
        this.operands = operands;
        // The button's element id is built from this group's ElementId, so each group's button is
        // distinct.
        addButton = new ButtonViewController(BindedObject, ElementId+ g.qf.냞낵());
        ConditionGroup = conditionGroup;
        itemControllers = new List<ConditionItemViewController>();
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        addButton.Initialize();
        addButton.Click += OnAddButtonClick;

        Localize();
    }

    public override void Localize()
    {
        base.Localize();
        addButton.Tooltip = String.Format(TradingPlatform.BusinessLayer.loc._(g.qf.냞났(), null, g.qf.냼냯()), loc._(g.qf.냞낲(), null, g.qf.냼냯()));
    }

    protected override void UpdateEnability()
    {
        addButton.Enabled = Enabled;
        foreach (ConditionItemViewController Controller in itemControllers)
            Controller.Enabled = Enabled;

        base.UpdateEnability();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        // Handlers are detached before disposal so that discarded rows can no longer call back
        // into this group.
        foreach (ConditionItemViewController oldController in itemControllers)
        {
            oldController.RemoveRequested -= OnItemRemoveRequested;
            oldController.ValueChanged -= OnValueChanged;
            oldController.Dispose();
        }
        itemControllers.Clear();

        // recreate items HTML
        BindedObject.UpdateHtml(ElementId + g.qf.냞낕(), HtmlAction.SetInnerHtml, String.Empty);

        addButton.Populate();

        // Rows are rebuilt in model order, so the first row created matches the first condition.
        foreach (ConditionItem Item in ConditionGroup.ConditionItems)
            AddItemController(Item);

    }

    public override void Dispose()
    {
        addButton.Click -= OnAddButtonClick;
        addButton.Dispose();
        base.Dispose();
    }

    private void OnAddButtonClick(object sender, EventArgs e)
    {
        // At 20 items the click does nothing, even if the button was still enabled.
        if (ConditionGroup.ConditionItems.Count >= MaxConditionItems)
            return;

        var conditionItem = new ConditionItem();
        // LINQ First() throws on an empty list, so operands must hold at least one entry before a
        // row can be added.
        conditionItem.Operand1 = operands.First();
        AddItemController(conditionItem);
        ConditionGroup.ConditionItems.Add(conditionItem);

        // Null is passed because the change comes from the group itself rather than from a row's
        // value.
        OnValueChanged(null);

        UpdateLabels();
        UpdateAddButtonEnability();
    }

    private void AddItemController(ConditionItem item)
    {
        var controller = new ConditionItemViewController(BindedObject, item, operands, ElementId + g.qf.냞낕());
        controller.RemoveRequested += OnItemRemoveRequested;
        controller.ValueChanged += OnValueChanged;
        controller.Initialize();
        controller.Populate();
        itemControllers.Add(controller);
    }

    private void OnItemRemoveRequested(ConditionItemViewController controller, ConditionItem item)
    {
        // Row and model entry are dropped together so the two lists stay aligned.
        ConditionGroup.ConditionItems.Remove(item);
        itemControllers.Remove(controller);
        BindedObject.UpdateHtml(controller.ElementId, HtmlAction.RemoveElement, String.Empty);

        controller.RemoveRequested -= OnItemRemoveRequested;
        controller.ValueChanged -= OnValueChanged;
        controller.Dispose();

        // A group may not stay empty, so removing its last row removes the whole group from the
        // page and disposes this controller.
        if (ConditionGroup.ConditionItems.Count == 0)
        {
            RemoveRequested?.Invoke(this);

            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, String.Empty);
            Dispose();
        }
        else
        {
            UpdateLabels();
        }
        // This runs even after self-disposal, so listeners still learn that a condition
        // disappeared.
        OnValueChanged(null);

        UpdateAddButtonEnability();
    }

    private void UpdateLabels()
    {
        // Returning early keeps the First() calls below from throwing when there are no rows.
        if (!itemControllers.Any())
            return;

        // Every row first gets the same label, then only the first row is given its own label and
        // class pair.
        itemControllers.ForEach(a => a.Label = g.qf.냞낲());

        // Entry and non-Entry swap which of the two classes the first row carries, so switching
        // types back and forth leaves exactly one of them set.
        if (ConditionControllerType == ConditionControllerType.Entry)
        {
            BindedObject.UpdateHtml(itemControllers.First().ElementId ?? g.qf.냐(), HtmlAction.RemoveClass, g.qf.냞낢());
            BindedObject.UpdateHtml(itemControllers.First().ElementId ?? g.qf.냐(), HtmlAction.AddClass, g.qf.냞낶());
            itemControllers.First().Label = g.qf.냞낾();
            return;
        }

        BindedObject.UpdateHtml(itemControllers.First().ElementId ?? g.qf.냐(), HtmlAction.AddClass, g.qf.냞낢());
        BindedObject.UpdateHtml(itemControllers.First().ElementId ?? g.qf.냐(), HtmlAction.RemoveClass, g.qf.냞낶());
        itemControllers.First().Label = g.qf.냞낓();
    }

    private void UpdateAddButtonEnability()
    {
        // Re-enables the button after a removal drops the count below 20.
        addButton.Enabled = itemControllers.Count < MaxConditionItems;
    }
}
