/*
 * Presents Underilier's index symbol as both SymbolId and Name, is never inverse, and takes its
 * contract multiplier from Underilier; the constructor only forwards the FundingContract to the
 * base.
 */
namespace 납
{
    internal class IndexSymbol : 납냖
    {
        internal override 냬.냬넊 SymbolType => 냬.냬넊.넊낹;

        internal override string SymbolId => Underilier.IndexSymbol;

        internal override string Name => Underilier.IndexSymbol;

        public override bool IsInverse => false;

        public override double? ContractMultiplier => Underilier.ContractMultiplier;

        public IndexSymbol(FundingContract client) : base(client) 
        {
        }
    }
}
