/*
 * Configures one watchlist panel button and performs its action for a symbol. Code selects which
 * panel the button opens, ButtonText overrides the displayed label and ButtonColor styles it, and
 * each change raises its own event. Localize builds the list of selectable actions that the
 * Settings getter needs, and the Settings setter writes user choices back through the same
 * properties. Action turns Code into a plugin name and parameters, raises Click, then sends an
 * open-plugin command to the application.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;

using System;
using System.Collections.Generic;
using System.Linq;

public class WatchlistPanelButtonAction : ICustomizable, ILocalizable
{
    private const string orderEntryBuy = "ORDERENTRY_BUY";
    private const string orderEntrySell = "ORDERENTRY_SELL";
    
    private List<SelectItem> names;
    private readonly bool _allowTradingPanels;
    private string code;
    private Action codeChanged;
    private Action<string, PluginParameters> click;
    private string localizedcode;
    public string buttonText;
    private Action buttonTextChanged;
    private TableEditingInfoButtonColor color;
    private Action colorChanged;
    /// <summary>
    /// The full list of selectable actions, including the two order-entry buttons. It is used when
    /// allowTradingPanels is true.
    /// </summary>
    private readonly string[] allNames =
    [
        LoginPanel.buttonNameKey,
        ShowOrderEntry.buttonBuyKey,
        ShowOrderEntry.buttonSellKey,
        ShowOrderBook.buttonNameKey,
        ShowLiveChart.buttonNameKey,
        ShowPosition.buttonNameKey,
        ShowWatchlist.buttonNameKey,
        ShowLog.buttonNameKey
    ];
    /// <summary>
    /// The same list without the two order-entry buttons. It is used when allowTradingPanels is
    /// false.
    /// </summary>
    private readonly string[] allTradingNames =
    [
        LoginPanel.buttonNameKey,
        ShowOrderBook.buttonNameKey,
        ShowLiveChart.buttonNameKey,
        ShowPosition.buttonNameKey,
        ShowWatchlist.buttonNameKey,
        ShowLog.buttonNameKey
    ];

    public WatchlistPanelButtonAction(bool allowTradingPanels = true)
    {
        _allowTradingPanels = allowTradingPanels;
    }

    public string Code
    {
        get => code;
        set
        {
            // An equal value returns early, so a repeated assignment neither relocalizes nor
            // raises CodeChanged.
            if (code == value)
                return;
            code = value;
            LocalizedCode = Localize(code);
            codeChanged?.Invoke();
        }
    }

    public event Action CodeChanged
    {
        add => this.codeChanged += value;
        remove => this.codeChanged -= value;
    }
    public event Action<string, PluginParameters> Click
    {
        add => this.click += value;
        remove => this.click -= value;
    }

    public string LocalizedCode
    {
        // A non-empty custom button text wins, otherwise the localized action name is shown. For
        // example, Code set to the order book key with empty text yields the localized "Order
        // Book".
        get => string.IsNullOrEmpty(ButtonText) ? localizedcode : ButtonText;
        private set => localizedcode = value;
    }

    public string ButtonText
    {
        get => this.buttonText;
        set
        {
            // Unlike Code, this raises ButtonTextChanged even when the value is unchanged.
            this.buttonText = value;
            buttonTextChanged?.Invoke();
        }
    }

    public event Action ButtonTextChanged
    {
        add => this.buttonTextChanged += value;
        remove => this.buttonTextChanged -= value;
    }

    public TableEditingInfoButtonColor ButtonColor
    {
        get => color;
        set
        {
            color = value;
            colorChanged?.Invoke();
        }
    }
    public event Action ButtonColorChanged
    {
        add => this.colorChanged += value;
        remove => this.colorChanged -= value;
    }
    /// <summary>
    /// True only for the buy and sell order-entry codes.
    /// </summary>
    public bool RequireTradingAllowed =>
        Code == ShowOrderEntry.buttonBuyKey || Code == ShowOrderEntry.buttonSellKey;
    private static string Localize(string a)
    {
        // A null or unknown code falls to the last arm and maps to an empty string.
        return  a switch
        {
            ShowOrderEntry.buttonBuyKey => loc._("Order Entry - Buy"),
            ShowOrderEntry.buttonSellKey => loc._("Order Entry - Sell"),
            ShowOrderBook.buttonNameKey => loc._("Order Book"),
            ShowPosition.buttonNameKey => loc._("Positions"),
            ShowLiveChart.buttonNameKey => loc._("Live Chart"),
            ShowWatchlist.buttonNameKey => loc._("Watchlist"),
            ShowLog.buttonNameKey => loc._("Logs & Streams"),
            LoginPanel.buttonNameKey => loc._("Open trading"),
            _ => string.Empty
        };
    }
    
    /// <summary>
    /// This must run before Settings is read, because names is only built here and the getter
    /// searches it.
    /// </summary>
    public void Localize()
    {
        LocalizedCode = Localize(Code);
        this.names = [];
        foreach (var name in _allowTradingPanels ? allNames : allTradingNames)
        {
            this.names.Add(new SelectItem(Localize(name), name));
        }
    }

    public IList<SettingItem> Settings
    {
        get
        {
            var buttonColors = new List<SelectItem>
            {
                new("Default", TableEditingInfoButtonColor.Default),
                new(Localization.loc.tablecolor_green, TableEditingInfoButtonColor.Buy),
                new(Localization.loc.tablecolor_red, TableEditingInfoButtonColor.Sell),
                new(Localization.loc.warnning, TableEditingInfoButtonColor.Warning)
            };
            // FirstOrDefault returns null when Code matches no entry, which leaves the action
            // selector without a current choice. Sort indexes 2 to 4 fix the order of the three
            // settings.
            return new List<SettingItem>
            {
                new SettingItemSelectorLocalized("Code", names.FirstOrDefault(IsCurrentCode), this.names)
                {
                    SortIndex = 2, 
                    Text = loc._("Action:")
                },
                new SettingItemString("ButtonText", ButtonText)
                {
                    SortIndex = 3, 
                    Text = loc._("Button text:")
                },
                new SettingItemSelectorLocalized("ButtonColor", buttonColors.FirstOrDefault(IsCurrentColor),
                    buttonColors)
                {
                    SortIndex = 4, 
                    Text = loc._("Button color:")
                },
            };
        }
        set
        {
            try
            {
                // Each item is applied only if it is present with a value of the expected type, so
                // a partial list changes only what it contains. Code is set before ButtonText and
                // ButtonColor.
                if (value.GetItemByName("Code") is SettingItemSelectorLocalized { Value: SelectItem selectItem })
                {
                    Code = (string)selectItem.Value;
                }
                if (value.GetItemByName("ButtonText") is SettingItemString { Value: string text })
                {
                    ButtonText = text;
                }
                if (value.GetItemByName("ButtonColor") is SettingItemSelectorLocalized { Value: SelectItem colorSelectItem })
                {
                    ButtonColor = (TableEditingInfoButtonColor)colorSelectItem.Value;
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a value of an unexpected type in a cast, is logged, and the
                // settings not yet applied are skipped.
                Core.Instance.Loggers.Log(ex);
            }
        }
    }

    public void Action(Symbol symbol)
    {
        try
        {
            PluginParameters parameters = new PluginParameters();
            string plugin;
            // The sell and buy codes open the order entry plugin with a PlaceOrder request that
            // carries the symbol and a preset side. Any other code is used as the plugin name and
            // receives the symbol directly.
            switch (Code)
            {
                case orderEntrySell:
                case orderEntryBuy:
                    plugin = ShowOrderEntry.Key;
                    parameters.Add("PlaceOrder",
                        new PlaceOrderRequestParameters()
                        {
                            Symbol = symbol,
                            AdditionalParameters =
                            [
                                new SettingItemRadioLocalized(Localization.loc.Side,
                                    new SelectItem("Side", Code == orderEntrySell ? Side.Sell : Side.Buy))
                            ]
                        });
                    break;
                default:
                    plugin = Code;
                    parameters.Add("symbol", symbol);
                    break;
            }
            // Click subscribers get the same plugin name and parameters before the open command is
            // sent.
            click?.InvokeSafely(plugin, parameters);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = plugin, Parameters = parameters });
        }
        catch (Exception ex)
        {
            // Errors are logged instead of thrown, so exceptions from building or sending the
            // command do not reach the caller.
            Core.Instance.Loggers.Log(ex);
        }
    }
    /// <summary>
    /// Matches selector items by their stored code or color value, which lets Settings preselect
    /// the current choices.
    /// </summary>
    private bool IsCurrentCode(SelectItem a) => (string)a.Value == Code;
    private bool IsCurrentColor(SelectItem a) => (TableEditingInfoButtonColor)a.Value == ButtonColor;
}
