using TradingPlatform.BusinessLayer;

namespace SimulationEnvironmentControls.Models;

/// <summary>
/// The replay row's own check (absent from the repository; written from BacktestingEnvironment.IsValidParameters, which
/// asks each row): a row needs a symbol that the core knows (not a placeholder of an absent or disconnected feed).
/// The message is a marker of the row's hidden string table.
/// </summary>
public sealed partial class SymboltemMarketReplay
{
    public bool IsValidParameters(out string error)
    {
        if (this.Symbol == null || this.Symbol.State == BusinessObjectState.Fake)
        {
            error = "{SymboltemMarketReplay.IsValidParameters}";
            return false;
        }

        error = null;
        return true;
    }
}
