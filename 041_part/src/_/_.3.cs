/*
 * Holds the 낣냸 client and uses it in two steps. One copies the available leverage rates it reports
 * onto matching symbols; the other re-runs 낿 for a contract's symbol at that symbol's current
 * leverage.
 */
#nullable  enable

using HuobiGlobalFullVendor.API;
using 낰;

using S = a.az;

namespace 낣;

class 낣낸(낣냸 client) : 낰.SwapVendor(client)
{
    #region Fields

    private readonly 낣냸 restClient = client;

    #endregion

    #region Methods

    protected override void 낒(System.Threading.CancellationToken ct)
    {
        var infos = restClient.냎(ct, out var error);

        // When any error is reported, the loop never runs and no symbol is changed.
        if (!string.IsNullOrEmpty(error)) return;

        foreach (var info in infos)
        {
            if (냻난.TryGetValue(info.Symbol, out var symbol))
                symbol.AvailableLeverageRates = info.AvailableLevelRates;
        }
    }

    protected override void 낿(낣넏 contract, bool loadLimits = true)
    {
        // A contract whose code has no entry in 냻난 is skipped silently.
        if (냻난.TryGetValue(contract.ContractCode, out var symbol))
            낿(symbol, symbol.LeverageRate, loadLimits);
    }

    /// <summary>
    /// Appends S.낭낱() to the given name unchanged.
    /// </summary>
    protected override string 넌(string name) => name + S.낭낱();

    #endregion
}
