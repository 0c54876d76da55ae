/*
 * Chooses between one account or all accounts, and between grouping assets by name or by account,
 * with explicit values 0 and 1.
 */
using System.ComponentModel;

namespace CryptoBalancesPanel.Misc
{

    enum AccountsMode
    {
        [Description("Single account")]
        Single = 0,

        [Description("All accounts")]
        All = 1
    }

    enum GroupingMode
    {
        [Description("Group by asset")]
        AssetCombinedByName = 0,

        [Description("Group by connection")]
        AssetGroupedByAccount = 1,
    }
}
