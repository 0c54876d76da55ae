using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A position as it was when it closed (left its connection), with the last price it traded at.</summary>
public class ClosedPosition : Position
{
    public double LastTradedPrice { get; }
    public DateTime CloseTime { get; }

    internal ClosedPosition(Position position)
        : base(new MessageOpenPosition(position.Symbol?.Id)
        {
            PositionId = position.Id,
            AccountId = position.Account?.Id,
            Side = position.Side,
            Quantity = position.Quantity,
            OpenPrice = position.OpenPrice,
            OpenTime = position.OpenTime,
            LiquidationPrice = position.LiquidationPrice,
            AdditionalInfoItems = position.AdditionalInfo?.ToList() ?? new List<AdditionalInfoItem>()
        }, position.Connection)
    {
        double last = position.Symbol?.Last ?? double.NaN;
        this.LastTradedPrice = double.IsNaN(last) || last <= 0 ? position.CurrentPrice : last;
        this.CloseTime = DateTime.UtcNow;
    }
}
