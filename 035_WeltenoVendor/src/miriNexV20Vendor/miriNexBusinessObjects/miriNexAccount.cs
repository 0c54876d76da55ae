/*
 * Holds an account built from a trader message. The id is fixed at construction, while balance,
 * realized fee and realized PnL stay writable for later updates.
 */
using miriNex.ProtoFiles;

namespace miriNexV20Vendor.miriNexBusinessObjects;

internal class miriNexAccount
{
    public ProtoOATrader Trader { get; private set; }
    public double RealizedFee { get; set; }
    public double RealizedPnL { get; set; }
    public long CtidTraderAccountId { get; private set; }
    public double Balance { get; set; }

    public miriNexAccount(ProtoOATrader trader)
    {
        Trader = trader;
        Balance = trader.Balance.FromMonetary();
        CtidTraderAccountId = trader.ctidTraderAccountId;
        // Realized totals start at zero instead of being read from the trader record.
        RealizedFee = 0;
        RealizedPnL = 0;
    }
}
