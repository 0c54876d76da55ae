namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbolInfo
{
    private double minLot = 1;

    /// <summary>The smallest tradable quantity of the symbol; on a MessageSymbol it is that message's own MinLot.</summary>
    public double MinLot
    {
        get => this is MessageSymbol symbol ? symbol.MinLot : this.minLot;
        set
        {
            if (this is MessageSymbol symbol)
                symbol.MinLot = value;
            else
                this.minLot = value;
        }
    }

    private double lotStep = 1;

    /// <summary>The symbol's quantity step; on a MessageSymbol it is that message's own LotStep.</summary>
    public double LotStep
    {
        get => this is MessageSymbol symbol ? symbol.LotStep : this.lotStep;
        set
        {
            if (this is MessageSymbol symbol)
                symbol.LotStep = value;
            else
                this.lotStep = value;
        }
    }
}
