using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Trading;
using Dallanix.Plugins.Obveno.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Base class for custom actions
/// </summary>
public abstract class CustomAction : ICustomAction
{
    #region Constants

    /// <summary>
    /// These names are keys in persisted settings. Renaming one stops saved actions from loading
    /// their values.
    /// </summary>
    public const string TYPE_SETTING_NAME = "ActionCode";
    public const string ENABLED_SETTING_NAME = "Enabled";
    public const string TEXT_SETTING_NAME = "Text";
    public const string SOUND_PATH_SETTING_NAME = "SoundPath";

    #endregion Constants

    #region ICustomAction implementation

    /// <summary>
    /// Custom action type
    /// </summary>
    public abstract CustomActionType Type { get; }

    /// <summary>
    /// Custom action is activated
    /// </summary>
    public bool Enabled
    {
        get => this._enabled;
        set => this._enabled = value;
    }

    public ICustomActionContext Context { get; set; }

    /// <summary>
    /// Executes the custom action
    /// </summary>
    public abstract void Execute(object obj);

    /// <summary>
    /// Clones the instance
    /// </summary>
    public abstract object Clone();

    #endregion ICustomAction implementation

    #region Private fields

    private bool _enabled = true;

    #endregion Private fields

    /// <summary>
    /// Initializes a new instance of the <see cref="CustomAction"/> class.
    /// </summary>
    /// <param name="context">Custom action context</param>
    protected CustomAction(ICustomActionContext context)
    {
        this.Context = context;
    }
    /// <summary>
    /// The copy shares the origin's context object and copies only Enabled. Subclasses copy their
    /// own state.
    /// </summary>
    protected CustomAction(CustomAction origin)
    : this(origin.Context)
    {
        this.Enabled = origin.Enabled;
    }

    /// <summary>
    /// Returns string with type of custom action
    /// </summary>
    /// <returns>String with description of Type</returns>
    public override string ToString()
    {
        return this.Type.GetDescription();
    }

    public virtual void Dispose()
    { }

    /// <summary>
    /// Custom action settings
    /// </summary>
    public virtual IList<SettingItem> Settings
    {
        get
        {
            // Each read builds a new list, so edits to the returned items don't change the action
            // until the list is assigned back.
            return new List<SettingItem>()
            {
                new SettingItemBoolean(ENABLED_SETTING_NAME, Enabled),
                new SettingItemInteger(TYPE_SETTING_NAME, (int)Type)
            };
        }
        set
        {
            // Only Enabled is read here, and a missing key keeps the current value. A present
            // value that isn't a bool makes the cast throw.
            var dictionary = new SettingsHolder(value);

            if (dictionary.TryGetValue(ENABLED_SETTING_NAME, out var enabled))
                this.Enabled = (bool)enabled.Value;

        }
    }

    /// <summary>
    /// The defaults carry no ActionCode. Settings passed to Create(ActionWrapper) must add one, or
    /// the type lookup there has nothing to read.
    /// </summary>
    internal static IList<SettingItem> DefaultSettings
    {
        get
        {
            return new List<SettingItem>()
            {
                new SettingItemBoolean(ENABLED_SETTING_NAME, true)
            };
        }
    }

    /// <summary>
    /// Create a new instance
    /// </summary>
    /// <param name="code">Custom Action Code</param>
    /// <param name="context">Custom action context</param>
    /// <returns>Returns new instance</returns>
    public static CustomAction Create(
        CustomActionType code,
        ICustomActionContext context)
    {
        // Any code without a case here throws, so a new CustomActionType needs a matching entry.
        return code switch
        {
            CustomActionType.Message => new MessageCustomAction(context),
            CustomActionType.TelegramMessage => new TelegramMessageCustomAction(context),
            CustomActionType.Sound => new SoundCustomAction(context),
            CustomActionType.Webhook => new WebhookCustomAction(context),
#if AREA_TABLE // the table renderer (and its row actions) is not in the build yet
            CustomActionType.ColoringRow => new FillRowCustomAction(context),
            CustomActionType.ColoringCell => new FillRowCustomAction(context),
            CustomActionType.HidingRow => new HidingRowCustomAction(context),
#endif
            CustomActionType.PlaceOrder => new PlaceOrderCustomAction(context),
            CustomActionType.PlaceBuyMarkerOrder => new PlaceBuyMarkerOrderCustomAction(context),
            CustomActionType.PlaceSellMarkerOrder => new PlaceSellMarkerOrderCustomAction(context),
            CustomActionType.CloseNegativePositions => new CloseNegativePositionsCustomAction(context),
            CustomActionType.ClosePositivePositions => new ClosePositivePositionsCustomAction(context),
            CustomActionType.CloseLongPositions => new CloseLongPositionsCustomAction(context),
            CustomActionType.CloseShortPositions => new CloseShortPositionsCustomAction(context),
            CustomActionType.CancelAllOrders => new CancelAllOrdersCustomAction(context),
            CustomActionType.CloseAllPositions => new CloseAllPositionsCustomAction(context),
            CustomActionType.ClosePositionBySymbol => new ClosePositionBySymbolCustomAction(context),
            CustomActionType.Flatten => new FlattenCustomAction(context),
            CustomActionType.CancelBuyOrders => new CancelBuyOrdersCustomAction(context),
            CustomActionType.CancelSellOrders => new CancelSellOrdersCustomAction(context),
            CustomActionType.CancelLimitOrders => new CancelLimitOrdersCustomAction(context),
            CustomActionType.CancelStopOrders => new CancelStopOrdersCustomAction(context),
            _ => throw new Exception($"Custom action code is not found!"),
        };
    }

    public static ICustomAction Create(ActionWrapper actionWrapper, ICustomActionContext context)
    {
        // The type is read from the ActionCode integer first. All settings are then applied to the
        // created action, including ActionCode and Enabled.
        var customAction = Create(code: (CustomActionType)actionWrapper.Settings.GetValue<int>(CustomAction.TYPE_SETTING_NAME), context);
        customAction.Settings = actionWrapper.Settings;
        return customAction;
    }
}
