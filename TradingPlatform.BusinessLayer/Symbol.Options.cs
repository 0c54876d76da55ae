using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>Call or put, for an option.</summary>
    public OptionType OptionType { get; internal set; }

    /// <summary>An option's or future's contract details from its message; the underlier is looked up on the connection.</summary>
    private void UpdateOptionDetails(MessageSymbolInfo message)
    {
        this.UnderlierId = message.UnderlierId;
        this.ExpirationDate = message.ExpirationDate;
        this.StrikePrice = message.StrikePrice;
        this.OptionType = message.OptionType;
        this.Root = message.Root;
        this.FutureContractType = message.FutureContractType;
        if (message.UnderlierId != null)
            this.Underlier = this.Connection?.BusinessObjects.GetSymbol(message.UnderlierId) ?? this.Underlier;
    }
}
