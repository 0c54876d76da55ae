using System;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace 넎;

/// <summary>
/// The arbitrage symbols editor's row under the name the editor uses (absent; the row is src/ViewControllerParts'
/// ArbitrageSymbolViewController): the editor hooks its events by obfuscated add/remove methods — 낿/낒 = remove clicked,
/// 낭/넌 = symbol changed, 냶/냎 = account changed — with handlers of this type, so the row raises them as itself.
/// </summary>
internal class ArbitrageSymbolRowViewController : ViewControllerParts.ArbitrageSymbolViewController
{
    private Action<ArbitrageSymbolRowViewController> removed, symbolChanged, accountChanged;

    public ArbitrageSymbolRowViewController(IHtmlBindable bindedObject, ArbitrageSymbol arbitrageSymbol, string parentId = null)
        : base(bindedObject, arbitrageSymbol, parentId)
    {
        RemoveClicked += _ => removed?.Invoke(this);
        SymbolChanged += _ => symbolChanged?.Invoke(this);
        AccountChanged += _ => accountChanged?.Invoke(this);
    }

    public void 낿(Action<ArbitrageSymbolRowViewController> handler) => removed += handler;

    public void 낒(Action<ArbitrageSymbolRowViewController> handler) => removed -= handler;

    public void 낭(Action<ArbitrageSymbolRowViewController> handler) => symbolChanged += handler;

    public void 넌(Action<ArbitrageSymbolRowViewController> handler) => symbolChanged -= handler;

    public void 냶(Action<ArbitrageSymbolRowViewController> handler) => accountChanged += handler;

    public void 냎(Action<ArbitrageSymbolRowViewController> handler) => accountChanged -= handler;
}
