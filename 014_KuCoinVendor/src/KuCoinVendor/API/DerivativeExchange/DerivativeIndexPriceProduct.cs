/*
 * Abstract ApiSymbol base that keeps the FundingContract passed at construction; TickSize is
 * virtual and by default returns that contract's IndexPriceTickSize.
 */
using KuCoinVendor.API.DerivativeExchange;
using 납;

namespace KuCoinVendor.API.DerivativeExchange
{
    internal abstract class DerivativeIndexPriceProduct : ApiSymbol
    {
        private readonly FundingContract underlier;
        internal FundingContract Underilier
        {
            get
            {
                return underlier;
            }
        }
        internal virtual double? TickSize
        {
            get
            {
                return this.Underilier.IndexPriceTickSize;
            }
        }

        public DerivativeIndexPriceProduct(FundingContract underlierProduct)
        {
            underlier = underlierProduct;
        }
    }
}
