/*
 * Manages one group of filter conditions joined by AND. It keeps a list of item view controllers
 * in step with conditionGroup.ConditionItems, adding to both through the add button and removing
 * from both when an item asks to be removed. OnPopulate discards all item controllers and rebuilds
 * them from the model. After each add or remove, the first item is labeled IF or OR_IF depending
 * on ConditionControllerType, and the rest are labeled AND. When the last item goes, the group
 * notifies its parent, removes its HTML and disposes itself.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

public class ConditionGroupViewController : TemplateViewController
{
    public event Action<ConditionGroupViewController> RemoveRequested;

    // Максимальное количество условий внутри группы
    private const int MaxConditionsInGroup = 20;

    // Названия разметок 
    private const string ConditionsGroupElement = "conditionGroup";
    private const string AddElement = "add";
    private const string ConditionItems = "conditionItems";
    private const string FormItem = "formItem";
    private const string If = "if";
    private const string Or = "or";
    private const string IfLabel = "IF";
    private const string OrIfLabel = "OR if";

    public ConditionGroup conditionGroup;

    private ButtonViewController addButtonViewController;
    private List<ConditionItemViewController> conditionItems;

    private ConditionControllerType conditionControllerType;
    private List<ColumnBaseInformation> columns;
    private Hashtable TableDictionary;

    /// <summary>
    /// Setting the type relabels existing items at once; with no item controllers, nothing changes
    /// until labels are next recomputed.
    /// </summary>
    public ConditionControllerType ConditionControllerType
    {
        get { return conditionControllerType; }
        set
        {
            conditionControllerType = value;

            UpdateLocalization();
        }
    }

    public ConditionGroupViewController(IHtmlBindable bindedObject, ConditionGroup conditionGroup, List<ColumnBaseInformation> columns, Hashtable TableDictionary, string parentId = null)
        : base(bindedObject, ConditionsGroupElement, parentId)
    {
        this.columns = columns;
        this.TableDictionary = TableDictionary;

        addButtonViewController = new ButtonViewController(BindedObject, ElementId + AddElement);

        this.conditionGroup = conditionGroup;
        this.columns = columns;
        conditionItems = new List<ConditionItemViewController>();
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        addButtonViewController.Initialize();
        addButtonViewController.Click += Add;

        Localize();
    }

    public override void Localize()
    {
        base.Localize();

        // The tooltip is the localized GROUP format with the localized AND word inserted.
        addButtonViewController.Tooltip = String.Format(loc._(Localization.Localization.GROUP), loc._(Localization.Localization.AND));

    }

    protected override void UpdateEnability()
    {
        // Pushes Enabled to the add button and every item before the base update runs.
        addButtonViewController.Enabled = Enabled;
        foreach (var item in conditionItems)
        {
            item.Enabled = Enabled;
        }

        base.UpdateEnability();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        // Clears the item container so rebuilt items do not sit beside stale markup, and unhooks
        // old controllers before disposing them so they cannot call back into this group.
        BindedObject.UpdateHtml(ElementId + ConditionItems, HtmlAction.SetInnerHtml, string.Empty);
        foreach (var oldItem in conditionItems)
        {
            oldItem.RemoveRequested -= Remove;
            oldItem.ValueChanged -= _conditionItemViewController_ValueChanged;
            oldItem.Dispose();
        }
        conditionItems.Clear();
        addButtonViewController.Populate();

        foreach (var item in conditionGroup.ConditionItems)
        {
            AddCondition(item);
        }
    }

    public override void Dispose()
    {
        addButtonViewController.Click -= Add;
        addButtonViewController.Dispose();

        base.Dispose();
    }

    private void Add(object sender, EventArgs e)
    {
        // The limit is checked against the model, while UpdateControllAddButton counts
        // controllers; the two counts stay equal because every add and remove changes both.
        if (conditionGroup.ConditionItems.Count < MaxConditionsInGroup)
        {
            var conditionItem = new ConditionItem();
            // New conditions start on the first column, so an empty columns list makes First
            // throw.
            conditionItem.Column = columns.First();
            AddCondition(conditionItem);
            conditionGroup.ConditionItems.Add(conditionItem);

            OnValueChanged(null);

            UpdateLocalization();
        }

        UpdateControllAddButton();
    }

    private void AddCondition(ConditionItem conditionItem)
    {
        // Items render into this group's conditionItems container and share its columns and
        // TableDictionary.
        var conditionItemViewController = new ConditionItemViewController(BindedObject, conditionItem, columns, TableDictionary, ElementId + ConditionItems);
        conditionItemViewController.RemoveRequested += Remove;
        conditionItemViewController.ValueChanged += _conditionItemViewController_ValueChanged;

        conditionItemViewController.Initialize();
        conditionItemViewController.Populate();

        conditionItems.Add(conditionItemViewController);
    }

    private void Remove(object objectItem)
    {
        var item = (ConditionItemViewController)objectItem;

        conditionGroup.ConditionItems.Remove(item.conditionItem);
        conditionItems.Remove(item);

        if (conditionGroup.ConditionItems.Count == 0)
        {
            // The parent is told before the HTML is removed and the group is disposed.
            RemoveRequested?.Invoke(this);

            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
            Dispose();
        }
        else
        {
            UpdateLocalization();
        }

        UpdateControllAddButton();
    }

    private void UpdateLocalization()
    {
        if (!conditionItems.Any())
        {
            return;
        }

        // For example, three items of type If end up labeled IF, AND, AND, and the first one gets
        // the CSS class if in place of or.
        conditionItems.ForEach(i => i.Label = Localization.Localization.AND);

        if (ConditionControllerType == ConditionControllerType.If)
        {
            BindedObject.UpdateHtml(conditionItems.First().ID ?? string.Empty, HtmlAction.RemoveClass, Or);
            BindedObject.UpdateHtml(conditionItems.First().ID ?? string.Empty, HtmlAction.AddClass, If);

            conditionItems.First().Label = Localization.Localization.IF;
        }
        else
        {
            BindedObject.UpdateHtml(conditionItems.First().ID ?? string.Empty, HtmlAction.AddClass, Or);
            BindedObject.UpdateHtml(conditionItems.First().ID ?? string.Empty, HtmlAction.RemoveClass, If);

            conditionItems.First().Label = Localization.Localization.OR_IF;
        }
    }

    private void UpdateControllAddButton()
    {
        // Disables adding once 20 item controllers exist and enables it again after a removal
        // drops the count below that.
        addButtonViewController.Enabled = conditionItems.Count < MaxConditionsInGroup;
    }

    private void _conditionItemViewController_ValueChanged(ViewController controller)
    {
        OnValueChanged(null);
    }
}
