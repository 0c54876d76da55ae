namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// One leg of an arbitrage: the symbol traded, the account it is traded on, the commission counted for it and whether the
/// user selected it (written from its editors, 007's SettingItemArbitrageSymbolsViewController and
/// ArbitrageSymbolViewController, which edit these members in place).
/// </summary>
public class ArbitrageSymbol
{
    public Symbol Symbol { get; set; }

    public Account Account { get; set; }

    public double Commission { get; set; }

    public bool IsSelected { get; set; }

    /// <summary>The leg's row in the editor (renumbered from 0 after each add or remove).</summary>
    public int Index { get; set; }
}
