/*
 * Specializes the vendor so that GetRules appends one rule with value true to the base list. This
 * needs base.GetRules to return a list that accepts Add.
 */
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace CoinbaseProVendor.Net
{
    internal class CoinbaseExtendedVendor : Vendor
    {
        public CoinbaseExtendedVendor(Coinbase coinbase) : base(coinbase)
        {
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var rules = base.GetRules(token);
            rules.Add(new MessageRule { Name = "", Value = true });
            return rules;
        }
    }
}
