// Stand-in for the TAI-PAN RTD client library (TPRAccess): a security with its master data and latest prices.
namespace TPRAccess
{
    public class TPRSymbol
    {
        public int SymbolNo { get; set; }
        /// <summary>The symbol code, "name.exchange" (e.g. "SAP.ETR").</summary>
        public string SymbolString { get; set; }
        public string Name { get; set; }
        public int Exchange { get; set; }
        public int SecurityType { get; set; }
        public string Currency { get; set; }
        public string ISIN { get; set; }
        public string WKN { get; set; }
        public double TickValue { get; set; } = 1;
        public int PriceDelayInMinutes { get; set; }
        public DateTime TerminationDate { get; set; }

        public TPRQuoteTick LastTrade { get; set; } = new TPRQuoteTick();
        public TPRQuoteTick LastBid { get; set; } = new TPRQuoteTick();
        public TPRQuoteTick LastAsk { get; set; } = new TPRQuoteTick();
        public double? DayOpen { get; set; }
        public double? DayHigh { get; set; }
        public double? DayLow { get; set; }
        public double? PrevClose { get; set; }
        public double? DayVolume { get; set; }

        public DateTime AGMDate { get; set; }
        public long BondBranch { get; set; }
        public double BondInterestRate { get; set; }
        public DateTime BondMatury { get; set; }
        public double BonusLevel { get; set; }
        public double Cap { get; set; }
        public double CashFlow { get; set; }
        public decimal ConversionRatio1 { get; set; }
        public decimal ConversionRatio2 { get; set; }
        public int Country { get; set; }
        public double Divident { get; set; }
        public double Earning { get; set; }
        public string EDV { get; set; }
        public long FundSegment { get; set; }
        public DateTime InsertDatum { get; set; }
        public int InterestSector { get; set; }
        public int InvestmentCompany { get; set; }
        public string IssuerShortCode { get; set; } = string.Empty;
        public double KnockOutValue { get; set; }
        public DateTime LastTradingDay { get; set; }
        public double MarketCap { get; set; }
        public double SecurityLevel { get; set; }
        public DateTime SecurityLevelHitDate { get; set; }
        public decimal StopPrice { get; set; }
        public int StopPriceAlertStatus { get; set; }
        public double SubscriptionPrice { get; set; }
        public decimal TargetPrice { get; set; }
        public int TargetPriceAlertStatus { get; set; }
        public DateTime EndTrading { get; set; }
        public int UnderlyingSecurityType { get; set; }
        public string UnderlyingWPK { get; set; }
        public int UnderlyingSymbolNo { get; set; }
        public long UPC { get; set; }
        public int WarrentType { get; set; }

        /// <summary>Decimal places of a price of this symbol: those the price shows (at least 2, at most 8).</summary>
        public int CalculateDecimalPlaces(double price)
        {
            if (double.IsNaN(price) || double.IsInfinity(price))
                return 2;
            var places = 0;
            var value = Math.Abs(price);
            while (places < 8 && Math.Abs(value - Math.Round(value)) > 1e-9)
            {
                value *= 10;
                places++;
            }
            return Math.Max(2, places);
        }

        public override string ToString() => $"{SymbolNo} {SymbolString}";
    }
}
