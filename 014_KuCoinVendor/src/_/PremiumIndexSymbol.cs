/*
 * Behaves like IndexSymbol except for symbol type 냬.냬넊.넊내 and an id and name both taken from
 * Underilier.PremiumsSymbol1M.
 */
namespace 납
{
    internal class PremiumIndexSymbol : IndexSymbol
    {
        internal override 냬.냬넊 SymbolType => 냬.냬넊.넊내;

        internal override string SymbolId => Underilier.PremiumsSymbol1M;

        internal override string Name => Underilier.PremiumsSymbol1M;

        public PremiumIndexSymbol(FundingContract client) : base(client)
        {
        }
    }
}
