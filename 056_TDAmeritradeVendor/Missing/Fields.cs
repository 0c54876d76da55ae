// Stands in for an absent holder of 056_TDAmeritradeVendor (its data is not in the repository). Every member
// returns a marker made from its own name; no text is guessed.
namespace TDAmeritradeVendor
{
    internal static class Fields
    {
        internal static string AccountParameter() => "{AccountParameter}";
        internal static string AskPrice() => "{AskPrice}";
        internal static string AskSize() => "{AskSize}";
        internal static string BidPrice() => "{BidPrice}";
        internal static string BidSize() => "{BidSize}";
        internal static string ClosePrice() => "{ClosePrice}";
        internal static string ConnectionClosedMessage() => "{ConnectionClosedMessage}";
        internal static string DefaultDestination() => "{DefaultDestination}";
        internal static string FieldA() => "{FieldA}";
        internal static string FieldB() => "{FieldB}";
        internal static string FieldC() => "{FieldC}";
        internal static string FieldD() => "{FieldD}";
        internal static string FromParameter() => "{FromParameter}";
        internal static string HighPrice() => "{HighPrice}";
        internal static string Key() => "{Key}";
        internal static string LastPrice() => "{LastPrice}";
        internal static string LowPrice() => "{LowPrice}";
        internal static string OpenInterest() => "{OpenInterest}";
        internal static string OpenPrice() => "{OpenPrice}";
        internal static string OptionAskSize() => "{OptionAskSize}";
        internal static string OptionBidSize() => "{OptionBidSize}";
        internal static string OptionClosePrice() => "{OptionClosePrice}";
        internal static string OptionLowPrice() => "{OptionLowPrice}";
        internal static string OptionOpenInterest() => "{OptionOpenInterest}";
        internal static string OptionOpenPrice() => "{OptionOpenPrice}";
        internal static string OptionService() => "{OptionService}";
        internal static string PriceTypeA() => "{PriceTypeA}";
        internal static string PriceTypeB() => "{PriceTypeB}";
        internal static string PriceTypeC() => "{PriceTypeC}";
        internal static string PriceTypeDefault() => "{PriceTypeDefault}";
        internal static string QuoteFieldsA() => "{QuoteFieldsA}";
        internal static string QuoteFieldsB() => "{QuoteFieldsB}";
        internal static string QuoteFieldsC() => "{QuoteFieldsC}";
        internal static string QuoteFieldsDefault() => "{QuoteFieldsDefault}";
        internal static string ReportName() => "{ReportName}";
        internal static string ServiceA() => "{ServiceA}";
        internal static string ServiceB() => "{ServiceB}";
        internal static string ServiceC() => "{ServiceC}";
        internal static string SpecialDestination() => "{SpecialDestination}";
        internal static string SpecialExchange() => "{SpecialExchange}";
        internal static string Symbol() => "{Symbol}";
        internal static string ToParameter() => "{ToParameter}";
        internal static string accountId() => "{accountId}";
        internal static string additionalFee() => "{additionalFee}";
        internal static string amount() => "{amount}";
        internal static string cashBalanceEffectFlag() => "{cashBalanceEffectFlag}";
        internal static string cdscFee() => "{cdscFee}";
        internal static string commission() => "{commission}";
        internal static string cost() => "{cost}";
        internal static string description() => "{description}";
        internal static string instruction() => "{instruction}";
        internal static string netAmount() => "{netAmount}";
        internal static string optRegFee() => "{optRegFee}";
        internal static string orderDate() => "{orderDate}";
        internal static string orderId() => "{orderId}";
        internal static string otherCharges() => "{otherCharges}";
        internal static string price() => "{price}";
        internal static string rFee() => "{rFee}";
        internal static string regFee() => "{regFee}";
        internal static string secFee() => "{secFee}";
        internal static string settlementDate() => "{settlementDate}";
        internal static string subAccount() => "{subAccount}";
        internal static string symbol() => "{symbol}";
        internal static string transactionDate() => "{transactionDate}";
        internal static string transactionId() => "{transactionId}";
        internal static string transactionSubType() => "{transactionSubType}";
        internal static string type() => "{type}";
    }
}
