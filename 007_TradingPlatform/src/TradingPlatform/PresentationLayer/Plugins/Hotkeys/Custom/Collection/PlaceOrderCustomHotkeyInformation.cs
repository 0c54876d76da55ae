/*
 * Holds the order that a place-order hotkey sends, as an OrderEntryModel, and saves it to and
 * restores it from XML. The getter repairs the model on each read: a symbol or account whose state
 * is Deleted is replaced by the live object Core returns for the same info. ToXElement writes the
 * model's settings list. FromXElement accepts either an OrderParameters node, which wins when
 * present, or that settings list.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Class represents place order Hotkeys information.
/// </summary>
public sealed class PlaceOrderCustomHotkeyInformation : CustomHotkeyInformation
{
    private OrderEntryModel _orderEntryModel;

    #region Properties

    public OrderEntryModel OrderEntryModel
    {
        get
        {
            // Every read of the property runs this repair and changes the stored model in place,
            // so callers such as ToXElement, which reads it twice, see the repaired objects.
            if (this._orderEntryModel?.OrderParameters != null)
            {
                if (this._orderEntryModel.OrderParameters.Symbol is { State: BusinessObjectState.Deleted })
                {
                    var symbol = Core.Instance.GetSymbol(this._orderEntryModel.OrderParameters.Symbol.CreateInfo());
                    // When Core finds no match, the deleted object is kept.
                    if (symbol != null)
                        this._orderEntryModel.OrderParameters.Symbol = symbol;
                }

                if (this._orderEntryModel.OrderParameters.Account is { State: BusinessObjectState.Deleted })
                {
                    var account = Core.Instance.GetAccount(this._orderEntryModel.OrderParameters.Account.CreateInfo());
                    if (account != null)
                        this._orderEntryModel.OrderParameters.Account = account;
                }
            }

            return this._orderEntryModel;
        }

        set => this._orderEntryModel = value;
    }

    /// <summary>
    /// A hotkey with no order model, such as one whose XML had neither node, reports errors.
    /// </summary>
    public override bool HasErrors => this.OrderEntryModel == null;

    public override bool HasSettings => true;

    #endregion

    #region ClassLifeCycle

    public PlaceOrderCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
        : base(key, modifiers, CustomHotkeysType.PlaceCustomOrder, name, id)
    { }

    #endregion ClassLifeCycle

    #region Public methods

    /// <inheritdoc cref="CustomHotkeyInformation.ToXElement" />
    public override XElement ToXElement()
    {
        var customHotkeyParameterNode = base.ToXElement();

        if (this.OrderEntryModel != null)
        {
            var settings = this.OrderEntryModel.Settings;
            var customHotkeySettingsNode = new XElement(COrderEntryModel.Settings);
            // Each setting becomes its own child element, which is the form the Settings branch of
            // FromXElement reads back.
            foreach (var setting in settings)
                customHotkeySettingsNode.Add(setting.ToXElement());

            customHotkeyParameterNode.Add(customHotkeySettingsNode);
        }

        return customHotkeyParameterNode;
    }

    /// <inheritdoc cref="CustomHotkeyInformation.FromXElement" />
    public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        base.FromXElement(element, deserializationInfo);

        var nodeOrderParameters = element.Element(CPlaceOrderCustomHotkeyInformation.OrderParameters);
        // The OrderParameters form builds the model from the order parameters alone and ignores
        // any Settings node.
        if (nodeOrderParameters != null)
        {
            var placeOrderRequestParameters = new PlaceOrderRequestParameters();
            placeOrderRequestParameters.FromXElement(nodeOrderParameters, deserializationInfo);

            this.OrderEntryModel = new OrderEntryModel()
            {
                OrderParameters = placeOrderRequestParameters
            };
        }
        else
        {
            // When neither node exists, the current model stays as it was.
            var nodeSettings = element.Element(COrderEntryModel.Settings);
            if (nodeSettings != null)
            {
                var settings = new List<SettingItem>();
                // Nodes that don't deserialize to a SettingItem are dropped without error.
                foreach (var settingNode in nodeSettings.Elements(COrderEntryModel.SettingItem))
                    if (Serializer.DeserializeNode(settingNode, deserializationInfo) is SettingItem setting)
                        settings.Add(setting);

                this.OrderEntryModel = new OrderEntryModel()
                {
                    Settings = settings
                };
            }
        }
    }

    #endregion Public Methods
}
