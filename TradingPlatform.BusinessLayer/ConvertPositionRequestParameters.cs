namespace TradingPlatform.BusinessLayer;

/// <summary>A broker's request to move (part of) a position to another product (046's convert position screen sends it
/// as a custom request; the vendor of the position's connection handles it).</summary>
public class ConvertPositionRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;

    public Position Position { get; set; }

    /// <summary>The quantity to convert, in lots.</summary>
    public double CloseQuantity { get; set; }

    /// <summary>The product the position moves to.</summary>
    public string ProductCode { get; set; }
}
