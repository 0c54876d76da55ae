/*
 * Supplies extra title text from whatever symbol the held provider reports: the separator followed
 * by the symbol's name. It returns an empty string when there is no provider or no symbol. The
 * text is rebuilt on each read, so it follows symbol changes; the title type is Add and the update
 * type is ByTimer.
 */
using TradingPlatform.BusinessLayer;
using G = TradingPlatform.PresentationLayer.Plugins.SymbolInPluginTitleData;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <inheritdoc cref="ICustomPluginTitle"/>
    public class SymbolInPluginTitle : ICustomPluginTitle
    {
        private readonly ICurrentSymbol currentSymbol;

        /// <param name="currentSymbol">Reference to the implementation of <see cref="ICurrentSymbol"/></param>
        public SymbolInPluginTitle(ICurrentSymbol currentSymbol)
        {
            this.currentSymbol = currentSymbol;
        }

        #region Implementation of ICustomPluginTitle

        /// <inheritdoc/>
        public virtual string Text
        {
            get
            {
                // The constructor accepts null, so a missing provider is handled here instead of
                // throwing.
                if (currentSymbol == null)
                {
                    return string.Empty;
                }

                Symbol symbol = currentSymbol.CurrentSymbol;
                if (symbol == null)
                {
                    return string.Empty;
                }
                return G.Separator + symbol.Name;
            }
        }

        /// <inheritdoc/>
        public ICustomPluginTitleUpdateType UpdateType => ICustomPluginTitleUpdateType.ByTimer;
        /// <inheritdoc/>
        public virtual ICustomPluginTitleType Type => ICustomPluginTitleType.Add;
        #endregion
    }
}
