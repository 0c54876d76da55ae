/*
 * Computes an open-position PnL from cached data. It looks up the position's cached PnL info, the
 * symbol's reference data and the account, and derives a gross figure from them. It then adds a
 * fee from the per-product or account-default commission, and sets a net figure only when gross
 * and fee share one asset. Any missing cache entry or unusable open PnL returns null, so the
 * platform gets no result rather than a partial one.
 */
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using Side = TradingPlatform.BusinessLayer.Side;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        public override PnL? CalculatePnL(PnLRequestParameters parameters)
        {
            if (parameters.PositionId == null)
                return null;

            if (!this.positionsPnlCache.TryGetValue(parameters.PositionId, out PnlInfo pnlInfo))
            {
                return null;
            }

            // The cached open PnL must be usable even when the average fill price will be used
            // instead, because it is the fallback in the other branches.
            if (!pnlInfo.OpenPnl.Use)
            {
                return null;
            }

            if (!this.rSymbolsCache.TryGetValue(parameters.Symbol.Id, out RefDataInfo rSymbol))
            {
                return null;
            }

            if (!this.rAccountsCache.TryGetValue(parameters.Account.Id, out AccountInfo rAccount))
            {
                return null;
            }

            double grossPnl;

            // The price-based recompute runs only when the symbol and account currencies match;
            // otherwise the cached open PnL is taken as is. Example: a buy of 2 at close 105 with
            // average 100 and point value 50 gives 1 * 5 * 2 * 50 = 500.
            if (rSymbol.Currency == rAccount.RmsInfo.Currency)
            {
                if (pnlInfo.AvgOpenFillPrice.Use)
                    grossPnl = (parameters.Side == Side.Buy ? 1 : -1) * (parameters.ClosePrice - pnlInfo.AvgOpenFillPrice.Value) * parameters.Quantity * rSymbol.SinglePointValue;
                else
                    grossPnl = pnlInfo.OpenPnl.Value;
            }
            else
                grossPnl = pnlInfo.OpenPnl.Value;

            PnL pnl = new()
            {
                GrossPnL = new PnLItem()
                {
                    AssetID = rSymbol.Currency,
                    Value = grossPnl,
                }
            };

            // The fee is charged for a round trip, rate times 2 times quantity; a rate of 1.5 on 3
            // lots gives 9. The per-product rate wins over the account default, and NaN marks a
            // rate that is not set.
            if (this.rmsProductsCache.TryGetValue(parameters.Account.Id, out var rmsDict)
                && rSymbol.ProductCode != null
                && rmsDict.TryGetValue(rSymbol.ProductCode, out ProductRmsInfo productRmsInfo)
                && !double.IsNaN(productRmsInfo.CommissionFillRate))
                pnl.Fee = new PnLItem()
                {
                    AssetID = rSymbol.Currency,
                    Value = productRmsInfo.CommissionFillRate * 2 * parameters.Quantity,
                };
            else if (!double.IsNaN(rAccount.RmsInfo.DefaultCommission))
                pnl.Fee = new PnLItem()
                {
                    AssetID = rAccount.RmsInfo.Currency,
                    Value = rAccount.RmsInfo.DefaultCommission * 2 * parameters.Quantity,
                };
            else
                pnl.Fee = new PnLItem()
                {
                    AssetID = rSymbol.Currency,
                    Value = 0,
                };

            // When the fee's asset differs from the gross asset, NetPnL stays unset rather than
            // mixing currencies.
            if (pnl.GrossPnL.AssetID == pnl.Fee.AssetID)
                pnl.NetPnL = new PnLItem()
                {
                    AssetID = pnl.GrossPnL.AssetID,
                    Value = pnl.GrossPnL.Value - pnl.Fee.Value
                };

            return pnl;
        }
    }
}
