using System.Windows.Input;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions.Actions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Trading;
using Dallanix.Plugins.Obveno.CustomActions;
#if AREA_TABLE
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;
#endif

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

/// <summary>
/// Base controller for one action row in the rules panel: a type selector, an enable checkbox, an
/// execution-variant selector and a remove button, with the action's settings kept in
/// settingsHolder.
/// </summary>
public class CustomActionTemplateViewController : TemplateViewController
{
    #region Fields

    /// <summary>
    /// Child element ids are built as ElementId plus these suffixes, so they must stay in step with
    /// the HTML template's ids.
    /// </summary>
    private const string ActionTypeSelectId = "actionType";
    /// <summary>
    /// Also used as the settings key for the enabled flag, so the template id and the stored
    /// setting name are the same string.
    /// </summary>
    private const string EnableCheckboxId = "action_enable";
    private const string ActionExecutionTypeSelectId = "actionExecutionVariants";
    private const string DeleteButtonId = "remove";

    protected SettingsHolder settingsHolder;


    private readonly DropDownViewController _actionExecutionTypeSelect;
    private readonly DropDownViewController _actionTypeSelect;
    private readonly CheckBoxViewController _enableCheckbox;
    private readonly ButtonViewController _removeButton;
    private readonly CustomActionType _specifiedActionType;
    private CustomActionType[] registeredActions;

    private bool isColoring;
    private ICommand deleteCommand;
    #endregion
    #region Properties

    /// <summary>
    /// Builds a new wrapper from a snapshot of the current setting values on every read; callers do
    /// not share a live list.
    /// </summary>
    public ActionWrapper ActionWrapper => new(settingsHolder.Values.ToList());

    /// <summary>
    /// When null, the type list falls back to the container's registered actions.
    /// </summary>
    public CustomActionType[] RegisteredActions
    {
        get => registeredActions;
        set => registeredActions = value;
    }

    public bool IsColoring
    {
        get => isColoring;
        protected set => isColoring = value;
    }

    #endregion

    #region Events

    public event Action<CustomActionTemplateViewController> ActionTypeChanged;

    public event Action<CustomActionTemplateViewController> OnRemove;

    #endregion

    [Bindable("deleteCommand")]
    public ICommand DeleteCommand
    {
        get => deleteCommand;

        set => SetValue(ref deleteCommand, value);
    }

    /// <summary>
    /// Child controllers are only constructed here; they are initialized and populated later in
    /// OnInitialize and OnPopulate.
    /// </summary>
    public CustomActionTemplateViewController(IHtmlBindable bindedObject, string templateName, CustomActionType actionType,
        ActionWrapper actionWrapper, string parentId = null) : base(bindedObject, templateName, parentId)
    {
        _actionTypeSelect = new DropDownViewController(BindedObject, this.ElementId + ActionTypeSelectId);
        _actionExecutionTypeSelect = new DropDownViewController(BindedObject, this.ElementId + ActionExecutionTypeSelectId);
        _removeButton = new ButtonViewController(BindedObject, this.ElementId + DeleteButtonId);
        _enableCheckbox = new CheckBoxViewController(BindedObject, this.ElementId + EnableCheckboxId);

        _specifiedActionType = actionType;
        // The holder is built from actionWrapper.Settings, so actionWrapper must not be null.
        settingsHolder = new SettingsHolder(actionWrapper.Settings);
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        _actionTypeSelect.Initialize();
        _actionTypeSelect.ValueChanged += OnActionTypeChanged;

        _enableCheckbox.Initialize();
        _enableCheckbox.ValueChanged += OnEnableChanged;

        _actionExecutionTypeSelect.Initialize();
        _actionExecutionTypeSelect.ValueChanged += OnActionExecutionTypeChanged;

        _removeButton.Initialize();
        _removeButton.Click += OnRemoveActionClicked;
    }

    public override void Localize()
    {
        base.Localize();

        _removeButton.Tooltip = loc._("Remove Action");

        if (_actionTypeSelect != null)
        {
            _actionTypeSelect.Localize("Action type");
            _actionTypeSelect.Tooltip = loc._("Select Action Type");
        }

        if (_enableCheckbox != null)
        {
            _enableCheckbox.Tooltip = loc._("Enable Action");
        }
    }

    /// <summary>
    /// The type list is filled before the selection is set, since the selection is looked up among
    /// these items.
    /// </summary>
    protected override void OnPopulate()
    {
        base.OnPopulate();

        _actionTypeSelect.Populate();
        _actionTypeSelect.Items = GetActionTypesItems();
        // Selects the item that matches the type this row was created for; if that type is not in
        // the list, nothing is selected.
        _actionTypeSelect.SelectedItem = _actionTypeSelect.Items.FirstOrDefault(OnSelectorType);

        _enableCheckbox.Populate();
        // A direct cast, so the settings must contain a boolean under "action_enable" or this
        // throws.
        _enableCheckbox.Checked = (bool)settingsHolder[EnableCheckboxId].Value;

        _actionExecutionTypeSelect.Populate();
        // Localizes again after populate so that the freshly set items and tooltips get translated
        // text.
        Localize();
    }

    /// <summary>
    /// The enable checkbox is not disposed here.
    /// </summary>
    public override void Dispose()
    {
        _actionTypeSelect.Dispose();
        _actionExecutionTypeSelect.Dispose();
        _removeButton.Dispose();

        base.Dispose();
    }

    /// <summary>
    /// Enabled and Visible are pushed to the child controls before the base runs, so the children
    /// match the row state.
    /// </summary>
    protected override void UpdateEnability()
    {
        _actionTypeSelect.Enabled = Enabled;
        _actionExecutionTypeSelect.Enabled = Enabled;
        _removeButton.Enabled = Enabled;

        base.UpdateEnability();
    }

    protected override void UpdateVisibility()
    {
        _actionTypeSelect.Visible = Visible;
        _actionExecutionTypeSelect.Visible = Visible;
        _removeButton.Visible = Visible;

        base.UpdateVisibility();
    }

    private List<ComboItem> GetActionTypesItems()
    {
        List<ComboItem> items = new List<ComboItem>();

        foreach (CustomActionType actionType in RegisteredActions ?? CustomActionsContainerTemplateViewController.RegisteredActions.ToArray())
        {
            items.Add(new ComboItem(actionType.GetDescription(), actionType));
        }

        return items;
    }

    /// <summary>
    /// Picking the row's current type does nothing. Picking another type swaps settingsHolder for
    /// that type's defaults and raises ActionTypeChanged, which lets the owner rebuild the row with
    /// the matching subclass.
    /// </summary>
    private void OnActionTypeChanged(ViewController viewController)
    {
        CustomActionType actionType = (CustomActionType)_actionTypeSelect.SelectedItem.Value;
        // The "is var _" pattern always matches, so only the equality test decides the early
        // return.
        if (actionType is var _ && actionType == _specifiedActionType)
        {
            return;
        }

        SettingsHolder settingsHolder;
        switch (actionType)
        {
            case CustomActionType.Message:
                {
                    settingsHolder = new SettingsHolder(MessageCustomAction.DefaultSettings);
                    break;
                }

            case CustomActionType.TelegramMessage:
                {
                    settingsHolder = new SettingsHolder(TelegramMessageCustomAction.DefaultSettings);
                    break;
                }

            case CustomActionType.Sound:
                {
                    settingsHolder = new SettingsHolder(SoundCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.Webhook:
                {
                    settingsHolder = new SettingsHolder(WebhookCustomAction.DefaultSettings);

                    break;
                }
#if AREA_TABLE // the table renderer (and its row actions) is not in the build yet
            case CustomActionType.ColoringCell:
                {
                    settingsHolder = new SettingsHolder(FillRowCustomAction.ColoringCellDefaultSettings);

                    break;
                }

            case CustomActionType.ColoringRow:
                {
                    settingsHolder = new SettingsHolder(FillRowCustomAction.ColoringRowDefaultSettings);

                    break;
                }
#endif

            case CustomActionType.CancelAllOrders:
                {
                    settingsHolder = new SettingsHolder(CancelAllOrdersCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CloseAllPositions:
                {
                    settingsHolder = new SettingsHolder(CloseAllPositionsCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.ClosePositionBySymbol:
                {
                    settingsHolder = new SettingsHolder(ClosePositionBySymbolCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.Flatten:
                {
                    settingsHolder = new SettingsHolder(FlattenCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CancelBuyOrders:
                {
                    settingsHolder = new SettingsHolder(CancelBuyOrdersCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CancelSellOrders:
                {
                    settingsHolder = new SettingsHolder(CancelSellOrdersCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CancelLimitOrders:
                {
                    settingsHolder = new SettingsHolder(CancelLimitOrdersCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CancelStopOrders:
                {
                    settingsHolder = new SettingsHolder(CancelStopOrdersCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CloseNegativePositions:
                {
                    settingsHolder = new SettingsHolder(CloseNegativePositionsCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.ClosePositivePositions:
                {
                    settingsHolder = new SettingsHolder(ClosePositivePositionsCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CloseLongPositions:
                {
                    settingsHolder = new SettingsHolder(CloseLongPositionsCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.CloseShortPositions:
                {
                    settingsHolder = new SettingsHolder(CloseShortPositionsCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.PlaceOrder:
                {
                    settingsHolder = new SettingsHolder(PlaceOrderCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.PlaceBuyMarkerOrder:
                {
                    settingsHolder = new SettingsHolder(PlaceMarkerOrderCustomAction.DefaultSettings);

                    break;
                }

            case CustomActionType.PlaceSellMarkerOrder:
                {
                    settingsHolder = new SettingsHolder(PlaceSellMarkerOrderCustomAction.DefaultSettings);

                    break;
                }

            // For an unlisted type, settingsHolder becomes null, and any later indexer access on
            // it would throw.
            default:
                {
                    settingsHolder = null;
                    break;
                }
        }
        // The local of the same name shadows the field, so the "this." qualifier is needed to
        // write the field.
        this.settingsHolder = settingsHolder;
        ActionTypeChanged?.Invoke(this);
    }

    private void OnActionExecutionTypeChanged(ViewController viewController)
    {

    }

    /// <summary>
    /// Stores the checkbox state under the same id, then refreshes enability and notifies listeners
    /// in that order.
    /// </summary>
    private void OnEnableChanged(ViewController viewController)
    {
        settingsHolder[EnableCheckboxId].Value = _enableCheckbox.Checked;

        UpdateEnability();
        OnValueChanged();
    }

    /// <summary>
    /// Listeners and the delete command run before Dispose, while the controller is still usable.
    /// </summary>
    private void OnRemoveActionClicked(object sender, EventArgs e)
    {
        OnRemove?.Invoke(this);
        this.TryExecuteCommand(DeleteCommand, this);

        Dispose();
    }

    /// <summary>
    /// Factory that maps an action type to its row controller. Only the colouring rows receive the
    /// column list. Types with no options share ActionOnlyTemplateViewController, and an unknown
    /// type returns null.
    /// </summary>
    public static CustomActionTemplateViewController Create(IHtmlBindable bindedObject, CustomActionType actionType, IList<SettingItem> settings, List<ColumnBaseInformation> columns, string parentId)
    {
        CustomActionTemplateViewController actionTemplateViewController;
        switch (actionType)
        {
            case CustomActionType.Message:
                {
                    actionTemplateViewController = new MessageActionTemplateViewController(bindedObject, CustomActionType.Message, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.TelegramMessage:
                {
                    actionTemplateViewController = new TelegramMessageActionTemplateViewController(bindedObject, CustomActionType.TelegramMessage, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.Sound:
                {
                    actionTemplateViewController = new SoundActionTemplateViewController(bindedObject, CustomActionType.Sound, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.Webhook:
                {
                    actionTemplateViewController = new WebhookActionTemplateViewController(bindedObject, CustomActionType.Webhook, new ActionWrapper(settings), parentId);

                    break;
                }
#if AREA_TABLE // the table renderer (and its row actions) is not in the build yet
            case CustomActionType.ColoringCell:
                {
                    actionTemplateViewController = new CloringCellActionTemplateViewController(bindedObject, CustomActionType.ColoringCell, new ActionWrapper(settings), columns, parentId);

                    break;
                }

            case CustomActionType.ColoringRow:
                {
                    actionTemplateViewController = new ColoringRowActionTemplateViewController(bindedObject, CustomActionType.ColoringRow, new ActionWrapper(settings), columns, parentId);

                    break;
                }
#endif
            case CustomActionType.PlaceOrder:
                {
                    actionTemplateViewController = new OrderEntryCustomActionTemplateViewController(bindedObject, actionType, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.PlaceBuyMarkerOrder:
                {
                    actionTemplateViewController = new PlaceBuyMarketOrderCustomActionTemplateViewController(bindedObject, actionType, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.PlaceSellMarkerOrder:
                {
                    actionTemplateViewController = new PlaceBuyMarketOrderCustomActionTemplateViewController(bindedObject, actionType, new ActionWrapper(settings), parentId);
                    break;
                }

            case CustomActionType.CancelAllOrders:
            case CustomActionType.CancelBuyOrders:
            case CustomActionType.CancelSellOrders:
            case CustomActionType.CancelLimitOrders:
            case CustomActionType.CancelStopOrders:
            case CustomActionType.CloseAllPositions:
            case CustomActionType.Flatten:
            case CustomActionType.CloseNegativePositions:
            case CustomActionType.ClosePositivePositions:
            case CustomActionType.CloseLongPositions:
            case CustomActionType.CloseShortPositions:
            case CustomActionType.ClosePositionBySymbol:
                {
                    actionTemplateViewController = new SymbolFilterCustomActionTemplateViewController(bindedObject, actionType, new ActionWrapper(settings), parentId);
                    break;
                }

            default:
                {
                    actionTemplateViewController = null;
                    break;
                }
        }

        return actionTemplateViewController;
    }

    /// <summary>
    /// Reads the action type the action's settings store (ActionWrapper.ActionType: its "ActionCode" setting), so a
    /// stored type with no case leads to null.
    /// </summary>
    public static CustomActionTemplateViewController Create(IHtmlBindable bindedObject, ActionWrapper actionWrapper, List<ColumnBaseInformation> columns, string parentId)
    {
        CustomActionType actionType = actionWrapper.ActionType;

        return Create(bindedObject, actionType, actionWrapper.Settings, columns, parentId);
    }

    /// <summary>
    /// Predicate that selects the combo item whose value is this row's type.
    /// </summary>
    private bool OnSelectorType(ComboItem arg)
    {
        return ((CustomActionType)arg.Value == _specifiedActionType);
    }
}
