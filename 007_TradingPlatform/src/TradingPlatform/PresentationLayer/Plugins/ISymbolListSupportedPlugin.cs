/*
 * Lets a plugin accept a SymbolList that is added to it.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public interface ISymbolListSupportedPlugin
    {
        void AddSymbolList(SymbolList symbolList);
    }
}
