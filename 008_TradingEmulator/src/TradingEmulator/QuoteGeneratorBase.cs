/*
 * Holds the symbol a quote generator serves and gives subclasses an empty Dispose to override when
 * they own resources.
 */
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator
{
    public abstract class QuoteGeneratorBase : IDisposable
    {
        public readonly MessageSymbol MessageSymbol;

        public QuoteGeneratorBase(MessageSymbol messageSymbol)
        {
            MessageSymbol = messageSymbol;
        }

        public virtual void Dispose()
        {
        }
    }
}
