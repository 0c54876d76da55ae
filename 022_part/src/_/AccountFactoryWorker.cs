/*
 * Builds the account message: the id is fixed, and the name is the user's custom name when one is
 * set. The additional info carries two hidden items, the cached order count and a text value
 * chosen by whether rebates are working.
 */
using BinanceVendor.Business.Factories.Workers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

// ReSharper disable IdentifierTypo

namespace 낙;

internal class AccountFactoryWorker : IBinanceFactoryWorker<VendorContext, MessageAccount>
{
	public virtual MessageAccount Create(VendorContext context)
	{
		// The order count is read once here, so it reflects the cache at the moment the message is
		// built.
		var result = new MessageCryptoAccount
		{
			AccountId = a.co.낒냅(),
			AccountName = string.IsNullOrEmpty(context.Settings.AccountCustomName) ? a.co.낒냅() : context.Settings.AccountCustomName,
			AccountAdditionalInfo = new List<AdditionalInfoItem>
			{
				new()
				{
					Id = a.co.낭냱(),
					Hidden = true,
				},
				new()
				{
					Id = a.co.낭냺(),
					Hidden = true,
				},
				new()
				{
					Id = a.co.낭났(),
					DataType = ComparingType.Discrete,
					FormatingType = AdditionalInfoItemFormatingType.OnlyString,
					GroupInfo = a.co.낭낲(),
					NameKey = loc.key(a.co.낭낡()),
					SortIndex = 10,
					Value = context.Cache.Orders.Count,
					Hidden = false,
				},
				new()
				{
					Id = a.co.낭냧(),
					DataType = ComparingType.Text,
					GroupInfo = a.co.낭냪(),
					NameKey = loc.key(a.co.낭냟()),
					SortIndex = 100,
					Value = context.IsRebateWorking ? a.co.낭낵() : a.co.낭넑(),
				},
			},
		};

		return result;
	}
}
