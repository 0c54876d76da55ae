/*
 * Shows a read-only details screen for one position. Initialize adds eleven labelled info rows to
 * the window's browser and stores their controllers. BindContext then binds each row's "value",
 * and for the side and P/L rows also its "color", to a named context property. Converters turn the
 * bound account, position, symbol and P/L objects into display text. The bindings assume
 * Initialize has already filled the controller fields.
 */
using OrderEntryPanel.ViewControllers.ModifyScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.PresentationLayer.Plugins;

namespace OrderEntryPanel.Views.ModifyScreens;

public class PositionScreenView : ModifyScreenView, IPositionView
{
    /// <summary>
    /// Each controller field is assigned only in Initialize; null! only silences nullable warnings
    /// until then.
    /// </summary>
    private InfoViewController accountInfoController = null!;
    private InfoViewController positionIdInfoController = null!;
    private InfoViewController connectionInfoController = null!;
    private InfoViewController symbolInfoController = null!;
    private InfoViewController sideInfoController = null!;
    private InfoViewController quantityInfoController = null!;
    private InfoViewController openPriceInfoController = null!;
    private InfoViewController currentPriceInfoController = null!;
    private InfoViewController grossPnlInfoController = null!;
    private InfoViewController feeInfoController = null!;
    private InfoViewController netPnlInfoController = null!;

    public bool DisplayQuantityInLots { get; set; }

    public override void Initialize(INativeWindow window)
    {
        base.Initialize(window);

        accountInfoController = AddInfoController(window.Browser, "Account");
        positionIdInfoController = AddInfoController(window.Browser, "Position ID");
        connectionInfoController = AddInfoController(window.Browser, "Connection");
        symbolInfoController = AddInfoController(window.Browser, "Symbol");
        sideInfoController = AddInfoController(window.Browser, "Side");
        quantityInfoController = AddInfoController(window.Browser, "Quantity");
        openPriceInfoController = AddInfoController(window.Browser, "Open price");
        currentPriceInfoController = AddInfoController(window.Browser, "Current price");
        grossPnlInfoController = AddInfoController(window.Browser, "Gross P/L to close");
        feeInfoController = AddInfoController(window.Browser, "Fee");
        netPnlInfoController = AddInfoController(window.Browser, "Net P/L");
    }

    protected override void BindContext()
    {
        base.BindContext();

        // Each binding feeds the named context property through its converter, so a null source
        // gives null text rather than throwing.
        Bind(accountInfoController, "value", "account")
            .WithConvertor(new ValueConverter<Account>(a => a?.GetCurrentName()))
            .ApplyValue();

        Bind(positionIdInfoController, "value", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Id))
            .ApplyValue();

        // The connection and symbol rows share the "symbol" source and differ only in which name
        // they pick.
        Bind(connectionInfoController, "value", "symbol")
            .WithConvertor(new ValueConverter<TradingPlatform.BusinessLayer.Symbol>(s => s?.Connection?.Name))
            .ApplyValue();

        Bind(symbolInfoController, "value", "symbol")
            .WithConvertor(new ValueConverter<TradingPlatform.BusinessLayer.Symbol>(s => s?.Name))
            .ApplyValue();

        // Only Side.Buy shows as "Long"; any other side shows as "Short", and the color binding
        // below uses the same test.
        Bind(sideInfoController, "value", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Side == Side.Buy ? "Long" : "Short"))
            .ApplyValue();

        Bind(sideInfoController, "color", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Side == Side.Buy ? "blueColor" : "redColor"))
            .ApplyValue();

        // The quantity is signed by side, so a sell position of 2 shows as -2. Whether it is shown
        // in lots comes from Application.Instance for the symbol's type.
        Bind(quantityInfoController, "value", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Symbol?.FormatQuantity((p.Side == Side.Buy ? 1 : -1) * p.Quantity, Application.Instance.NeedDisplayQuantityInLots(p.Symbol.SymbolType))))
            .ApplyValue();

        Bind(openPriceInfoController, "value", "position")
            .WithConvertor(new ValueConverter<Position>(p => p?.Symbol?.FormatPriceWithMaxPrecision(p.OpenPrice)))
            .ApplyValue();

        // The current price row takes its value with no converter, unlike the other price row.
        Bind(currentPriceInfoController, "value", "price").ApplyValue();
        Bind(currentPriceInfoController, "color").ApplyValue();

        BindPnlItem(grossPnlInfoController, "grossPnl");

        // The fee is formatted like the P/L items but gets no color binding.
        Bind(feeInfoController, "value", "fee")
            .WithConvertor(new ValueConverter<PnLItem>(i => i?.Format()))
            .ApplyValue();

        BindPnlItem(netPnlInfoController, "netPnl");
    }

    /// <summary>
    /// Binds a P/L row's text and color to the same context property. A value of 0 or more is green
    /// and a negative value is red. When the item is null, both text and color become null.
    /// </summary>
    private void BindPnlItem(InfoViewController pnlController, string pnlName)
    {
        Bind(pnlController, "value", pnlName)
            .WithConvertor(new ValueConverter<PnLItem>(i => i?.Format()))
            .ApplyValue();

        Bind(pnlController, "color", pnlName)
            .WithConvertor(new ValueConverter<PnLItem>(i => i is not null ? (i.Value >= 0 ? "greenColor" : "redColor") : null))
            .ApplyValue();
    }
}
