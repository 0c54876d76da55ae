/*
 * Places an order of type Strings.Market for a configured quantity on the symbol the action is
 * invoked on, using that symbol's default account. It derives directly from
 * Controls.CustomActionBase, so it has no filter type or saved symbol. The quantity is its only
 * extra state and is saved and restored through Settings. The virtual Side property and the
 * protected copy constructor let a derived class reuse this logic for another side.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using CustomActionType = TradingPlatform.PresentationLayer.Plugins.CustomActions.CustomActionType;

namespace Dallanix.Plugins.Obveno.CustomActions;

internal class PlaceBuyMarkerOrderCustomAction : Controls.CustomActionBase
{
    public const string RequestQuantityKey = "Request_Quantity";

    /// <summary>
    /// Starts at 1.0 and is replaced whenever Settings receives a quantity item.
    /// </summary>
    private double _requestQuantity;

    public override CustomActionType Type => CustomActionType.PlaceBuyMarkerOrder;

    protected virtual Side Side => Side.Buy;

    public PlaceBuyMarkerOrderCustomAction(ICustomActionContext context)
        : base(context)
    {
        _requestQuantity = 1.0;
    }

    protected PlaceBuyMarkerOrderCustomAction(PlaceBuyMarkerOrderCustomAction original)
        : base(original)
    {
        _requestQuantity = original._requestQuantity;
    }

    protected override void InvokeAction(Symbol symbol)
    {
        Account account = symbol?.GetDefaultAccount();
        // Returns silently when there is no symbol, no default account, or a quantity not above
        // zero. The negated comparison also rejects NaN, so a quantity of 0.0, -1 or NaN places
        // nothing.
        if (symbol == null || account == null || !(_requestQuantity > 0.0))
        {
            return;
        }
        // A Day time-in-force order whose Side comes from the virtual property, so an override
        // changes the direction here.
        PlaceOrderRequestParameters requestParameters = new PlaceOrderRequestParameters
        {
            Symbol = symbol,
            Account = account,
            Quantity = _requestQuantity,
            OrderTypeId = Strings.Market,
            TimeInForce = TimeInForce.Day,
            Side = Side
        };
        // Placed synchronously on the invoking thread, unlike the close and cancel actions. The
        // result is not checked.
        Core.Instance.PlaceOrder(requestParameters);
    }

    public override object Clone()
    {
        // Always builds this exact type, so a derived class needs its own Clone to keep its type.
        return new PlaceBuyMarkerOrderCustomAction(this);
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            settings.Add(CreateQuantitySetting(_requestQuantity));
            return settings;
        }
        set
        {
            base.Settings = value;
            // The quantity is read back only when an item named Strings.Quantity of type
            // SettingItemDouble is present. Otherwise the previous quantity stays.
            SettingItemDouble settingItemDouble = value.GetItemByName(Strings.Quantity) as SettingItemDouble;
            if (settingItemDouble != null)
            {
                _requestQuantity = (double)settingItemDouble.Value;
            }
        }
    }

    public static new IList<SettingItem> DefaultSettings
    {
        get
        {
            IList<SettingItem> defaultSettings = Controls.CustomActionBase.DefaultSettings;
            defaultSettings.Add(new SettingItemInteger(Strings.SendingSource, 22, 0));
            // The default quantity of 1.0 matches the value the public constructor sets.
            defaultSettings.Add(CreateQuantitySetting(1.0));
            return defaultSettings;
        }
    }

    /// <summary>
    /// Used by both the Settings getter and the defaults, so both describe the same editor. The
    /// minimum and the step are both 0.00000001, with 8 decimal places shown.
    /// </summary>
    protected static SettingItem CreateQuantitySetting(double value)
    {
        return new SettingItemDouble(Strings.Quantity, value, 0)
        {
            Increment = 1E-08,
            DecimalPlaces = 8,
            Minimum = 1E-08
        };
    }
}
