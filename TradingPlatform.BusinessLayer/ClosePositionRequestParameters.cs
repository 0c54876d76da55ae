namespace TradingPlatform.BusinessLayer;

/// <summary>A request to close a position, wholly or the given quantity.</summary>
public partial class ClosePositionRequestParameters : TradingRequestParameters
{
    private string positionId;

    public override RequestType Type => RequestType.ClosePosition;

    public Position Position { get; set; }

    public string PositionId
    {
        get => this.Position?.Id ?? this.positionId;
        set => this.positionId = value;
    }

    /// <summary>The quantity to close; NaN (the default) closes the whole position.</summary>
    public double CloseQuantity { get; set; } = double.NaN;
}
