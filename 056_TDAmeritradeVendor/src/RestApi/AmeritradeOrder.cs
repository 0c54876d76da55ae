/*
 * Plain data classes that System.Text.Json maps to and from the JSON of a REST trading API: orders
 * with their legs and execution activity, positions, error bodies and price candles. The file also
 * holds a DateTime converter driven by a format string, and an attribute that attaches that
 * converter to a member. Each serialized property has a JsonPropertyName equal to its own name,
 * which fixes the JSON key even when the serializer options apply a naming policy. Apart from the
 * converter pair, the classes hold no logic.
 */
using System;
using System.Text.Json.Serialization;
namespace TDAmeritradeVendor.RestApi;

/// <summary>
/// Numeric and bool properties are non-nullable, so a key missing from the JSON leaves 0 or false,
/// which cannot be told apart from a zero that was actually sent. Strings and arrays stay null
/// instead. Times such as enteredTime, closeTime and releaseTime are kept as raw strings and are
/// never parsed here.
/// </summary>
public class AmeritradeOrder
{
    [JsonPropertyName("session")]
    public string session { get; set; }
    [JsonPropertyName("duration")]
    public string duration { get; set; }
    [JsonPropertyName("orderType")]
    public string orderType { get; set; }
    /// <summary>
    /// JsonIgnore keeps cancelTime out of both reading and writing, so after deserialization it
    /// holds DateTime.MinValue until code assigns it.
    /// </summary>
    [JsonIgnore]
    public DateTime cancelTime { get; set; }
    [JsonPropertyName("complexOrderStrategyType")]
    public string complexOrderStrategyType { get; set; }
    [JsonPropertyName("quantity")]
    public double quantity { get; set; }
    [JsonPropertyName("filledQuantity")]
    public double filledQuantity { get; set; }
    [JsonPropertyName("remainingQuantity")]
    public double remainingQuantity { get; set; }
    [JsonPropertyName("requestedDestination")]
    public string requestedDestination { get; set; }
    [JsonPropertyName("destinationLinkName")]
    public string destinationLinkName { get; set; }
    [JsonPropertyName("releaseTime")]
    public string releaseTime { get; set; }
    [JsonPropertyName("stopPrice")]
    public double stopPrice { get; set; }
    [JsonPropertyName("stopPriceLinkBasis")]
    public string stopPriceLinkBasis { get; set; }
    [JsonPropertyName("stopPriceLinkType")]
    public string stopPriceLinkType { get; set; }
    /// <summary>
    /// The target is an int, so a fractional JSON value such as 0.5 makes deserialization throw a
    /// JsonException.
    /// </summary>
    [JsonPropertyName("stopPriceOffset")]
    public int stopPriceOffset { get; set; }
    [JsonPropertyName("stopType")]
    public string stopType { get; set; }
    [JsonPropertyName("priceLinkBasis")]
    public string priceLinkBasis { get; set; }
    [JsonPropertyName("priceLinkType")]
    public string priceLinkType { get; set; }
    [JsonPropertyName("price")]
    public double price { get; set; }
    [JsonPropertyName("taxLotMethod")]
    public string taxLotMethod { get; set; }
    [JsonPropertyName("orderLegCollection")]
    public Orderlegcollection[] orderLegCollection { get; set; }
    [JsonPropertyName("activationPrice")]
    public double activationPrice { get; set; }
    [JsonPropertyName("specialInstruction")]
    public string specialInstruction { get; set; }
    [JsonPropertyName("orderStrategyType")]
    public string orderStrategyType { get; set; }
    [JsonPropertyName("orderId")]
    public long orderId { get; set; }
    [JsonPropertyName("cancelable")]
    public bool cancelable { get; set; }
    [JsonPropertyName("editable")]
    public bool editable { get; set; }
    [JsonPropertyName("status")]
    public string status { get; set; }
    [JsonPropertyName("enteredTime")]
    public string enteredTime { get; set; }
    [JsonPropertyName("closeTime")]
    public string closeTime { get; set; }
    [JsonPropertyName("tag")]
    public string tag { get; set; }
    /// <summary>
    /// accountId is an int, so a JSON value above 2147483647 fails deserialization with a
    /// JsonException instead of wrapping.
    /// </summary>
    [JsonPropertyName("accountId")]
    public int accountId { get; set; }
    /// <summary>
    /// Nothing in this file joins the legId of an execution leg to the matching entry in
    /// orderLegCollection. Any such pairing has to be done by code that reads these objects.
    /// </summary>
    [JsonPropertyName("orderActivityCollection")]
    public Execution[] orderActivityCollection { get; set; }
    [JsonPropertyName("replacingOrderCollection")]
    public Replacingordercollection[] replacingOrderCollection { get; set; }
    [JsonPropertyName("childOrderStrategies")]
    public Childorderstrategy[] childOrderStrategies { get; set; }
    [JsonPropertyName("statusDescription")]
    public string statusDescription { get; set; }
}

public class Orderlegcollection
{
    [JsonPropertyName("orderLegType")]
    public string orderLegType { get; set; }
    [JsonPropertyName("legId")]
    public int legId { get; set; }
    [JsonPropertyName("instrument")]
    public AmeritradeInstrument instrument { get; set; }
    [JsonPropertyName("instruction")]
    public string instruction { get; set; }
    [JsonPropertyName("positionEffect")]
    public string positionEffect { get; set; }
    [JsonPropertyName("quantity")]
    public double quantity { get; set; }
    [JsonPropertyName("quantityType")]
    public string quantityType { get; set; }
}

public class Replacingordercollection
{
}

public class Childorderstrategy
{
}

/// <summary>
/// One activity record of an order. Its quantity and orderRemainingQuantity are read as sent and
/// are not checked against the parent order's filledQuantity or remainingQuantity.
/// </summary>
public class Execution
{
    [JsonPropertyName("activityType")]
    public string activityType { get; set; }
    [JsonPropertyName("executionType")]
    public string executionType { get; set; }
    [JsonPropertyName("quantity")]
    public double quantity { get; set; }
    [JsonPropertyName("orderRemainingQuantity")]
    public double orderRemainingQuantity { get; set; }
    [JsonPropertyName("executionLegs")]
    public Executionleg[] executionLegs { get; set; }
}

public class Executionleg
{
    [JsonPropertyName("legId")]
    public int legId { get; set; }
    [JsonPropertyName("quantity")]
    public double quantity { get; set; }
    [JsonPropertyName("mismarkedQuantity")]
    public double mismarkedQuantity { get; set; }
    [JsonPropertyName("price")]
    public double price { get; set; }
    [JsonPropertyName("time")]
    public string time { get; set; }
}

/// <summary>
/// Long and short holdings arrive as separate fields, so a net position has to be computed from
/// both. For example, longQuantity 100 and shortQuantity 0 nets to 100.
/// </summary>
public class AmeritradePosition
{
    [JsonPropertyName("shortQuantity")]
    public double shortQuantity { get; set; }
    [JsonPropertyName("averagePrice")]
    public double averagePrice { get; set; }
    [JsonPropertyName("currentDayProfitLoss")]
    public double currentDayProfitLoss { get; set; }
    [JsonPropertyName("currentDayProfitLossPercentage")]
    public double currentDayProfitLossPercentage { get; set; }
    [JsonPropertyName("longQuantity")]
    public double longQuantity { get; set; }
    [JsonPropertyName("settledLongQuantity")]
    public double settledLongQuantity { get; set; }
    [JsonPropertyName("settledShortQuantity")]
    public double settledShortQuantity { get; set; }
    [JsonPropertyName("agedQuantity")]
    public double agedQuantity { get; set; }
    [JsonPropertyName("instrument")]
    public AmeritradeInstrument instrument { get; set; }
    [JsonPropertyName("marketValue")]
    public double marketValue { get; set; }
}

public class AmeritradeWebRequestError
{
    [JsonPropertyName("error")]
    public string error { get; set; }
}

/// <summary>
/// The empty flag is read as sent and is never checked against candles. A missing candles key
/// leaves the array null whatever empty says.
/// </summary>
public class CandleList
{
    [JsonPropertyName("candles")]
    public Candle[] candles { get; set; }
    [JsonPropertyName("empty")]
    public bool empty { get; set; }
    [JsonPropertyName("symbol")]
    public string symbol { get; set; }
}

public class Candle
{
    /// <summary>
    /// The timestamp stays a raw long; nothing here converts it to a DateTime.
    /// </summary>
    [JsonPropertyName("datetime")]
    public long datetime { get; set; }
    [JsonPropertyName("open")]
    public double open { get; set; }
    [JsonPropertyName("high")]
    public double high { get; set; }
    [JsonPropertyName("low")]
    public double low { get; set; }
    [JsonPropertyName("close")]
    public double close { get; set; }
    [JsonPropertyName("volume")]
    public long volume { get; set; }
}

/// <summary>
/// Uses one format string for both directions, so a value written by this converter can be read
/// back by it only if the format keeps every part the caller needs.
/// </summary>
public class CustomDateTimeConverter : JsonConverter<DateTime>
{
    private readonly string _format;

    public CustomDateTimeConverter(string format)
    {
        this._format = format;
    }

    public override void Write(System.Text.Json.Utf8JsonWriter writer, DateTime date, System.Text.Json.JsonSerializerOptions options)
    {
        // DateTime.ToString(string) uses the current culture. A format such as "HH:mm" writes only
        // hours and minutes, so the date and the seconds are lost on a round trip.
        writer.WriteStringValue(date.ToString(_format));
    }

    public override DateTime Read(ref System.Text.Json.Utf8JsonReader reader, Type typeToConvert, System.Text.Json.JsonSerializerOptions options)
    {
        // ParseExact with a null provider also uses the current culture, and the text must match
        // _format exactly or it throws FormatException. A JSON null yields a null string, which
        // makes ParseExact throw ArgumentNullException. A non-string token makes GetString throw
        // InvalidOperationException.
        return DateTime.ParseExact(reader.GetString(), _format, null);
    }
}

public class JsonCustomDateTime : JsonConverterAttribute
{
    public readonly string Format;

    public JsonCustomDateTime(string format)
    {
        this.Format = format;
    }
    /// <summary>
    /// System.Text.Json calls this with the type of the annotated member or type. Only DateTime
    /// itself is accepted; any other type throws a bare Exception carrying no message.
    /// </summary>
    public override JsonConverter CreateConverter(Type typeToConvert)
    {
        if (typeToConvert != typeof(DateTime))
            throw new Exception();
        // Each call builds a new converter that captures this attribute's Format.
        return new CustomDateTimeConverter(this.Format);
    }
}
