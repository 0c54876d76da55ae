// The ids of CalculatorA's account info items (not in the repository; the texts are unknown, so each id is a marker
// made from its own name).
namespace TradingEmulator.AccountInfo;

internal sealed partial class CalculatorA
{
    public const string KEY_TOTAL = "{CalculatorA.KEY_TOTAL}";
    public const string KEY_UNREALIZED = "{CalculatorA.KEY_UNREALIZED}";
    public const string KEY_PL = "{CalculatorA.KEY_PL}";
    public const string KEY_FEE = "{CalculatorA.KEY_FEE}";
    public const string KEY_SWAPS = "{CalculatorA.KEY_SWAPS}";
}
