// Stand-in for the R|API reference data of an instrument (com.prideren.rapi.RefDataInfo).
namespace com.prideren.rapi
{
    public class RefDataInfo
    {
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public object Context { get; set; }
        public int RpCode { get; set; }
        public string Description { get; set; }
        public string InstrumentType { get; set; }
        public string ProductCode { get; set; }
        public string Currency { get; set; }
        public string TradingExchange { get; set; }
        public string TradingSymbol { get; set; }
        public string Underlying { get; set; }
        public string Expiration { get; set; }
        public string ExpirationTime { get; set; }
        public string OptionExpiryDate { get; set; }
        public string PeriodCode { get; set; }
        public string PutCallIndicator { get; set; }
        public string StrikeOperator { get; set; }
        public double StrikePrice { get; set; }
        public double SinglePointValue { get; set; }
        public double MaxPriceVariation { get; set; }
        public double CapPrice { get; set; }
        public double FloorPrice { get; set; }
        public string OpenTime { get; set; }
        public bool IsTradable { get; set; }
        public Trilean AllowHedging { get; set; }

        internal RefDataInfo Copy() => (RefDataInfo)MemberwiseClone();
    }
}
