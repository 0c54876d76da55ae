// Kagi's Initialize calls checkStatus(), defined nowhere: it is the integrity guard its static constructor runs (the part's
// RightAssembly checks), joined here under that name. Nothing is relaxed: an unsigned or mismatched build ends the program.
using RightAssembly;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorKagi;

public partial class HistoryProcessorKagi
{
    private void checkStatus()
    {
        FileSignatureChecker.CheckFile(typeof(HistoryProcessorKagi).Assembly.Location);
        AssemblyChecker.CheckAssemblies(typeof(Core).Assembly, typeof(HistoryProcessorKagi).Assembly);
    }
}
