/*
 * Account message worker for futures positions. It overrides the base worker's default account
 * name, and its availability hook adds two hidden additional-info items to the account it is
 * given.
 */
using BinanceVendor.Models;

using TradingPlatform.BusinessLayer.Integration;

using Position = TradingPlatform.BusinessLayer.Position;
using Side = TradingPlatform.BusinessLayer.Side;
using TradingPlatform.BusinessLayer;

using 낙;

namespace BinanceVendor.Business.Factories.Workers
{
    internal class BinanceFuturesPositionMessageWorker : BinanceFactoryAccountWorker
    {
        private protected override string DefaultAccountName => a.co.냶넏();

        private protected override void AddAvailibilityFuturesInfo(MessageAccount account, VendorContext vendor)
        {
            // Both items get only an Id and Hidden = true, with no value set here.
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem { Id = a.co.낭냱(), Hidden = true });
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem { Id = a.co.냶냧(), Hidden = true });
        }
    }
}
