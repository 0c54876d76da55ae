/*
 * Describes one market-depth level update read from JSON, using a sentinel to tell a price or size
 * field the message left out from one it sent. The constructor preloads Price and Size with the
 * sentinel. After deserialization an absent key keeps the sentinel, while an explicit JSON null
 * replaces it with null.
 */
#nullable enable

using System;
using BellaVio.API;
using BellaVio.Internal;
using Newtonsoft.Json;

namespace 낭;

internal class DepthLevel
{
    /// <summary>
    /// Equal to double.MinValue and used only as the "not sent" marker for Price and Size.
    /// </summary>
    private const double NoValue = -1.7976931348623157E+308;

    [JsonProperty("TIME")]
    public long? RawTime;
    [JsonProperty("LEVEL")]
    public short? Level { get; set; }
    [JsonProperty("PRICE")]
    public double? Price { get; set; }
    [JsonProperty("SIZE")]
    public double? Size { get; set; }
    [JsonProperty("ORDER_COUNT")]
    public int? OrderCount { get; set; }
    [JsonProperty("IMPLIED_ORDER_COUNT")]
    public int? ImpliedOrderCount { get; set; }
    [JsonProperty("IMPLIED_SIZE")]
    public double? ImpliedSize { get; set; }
    [JsonProperty("SIDE")]
    public ValratecDepthLevelSide? Side { get; set; }
    [JsonProperty("ACTION")]
    public ValratecDepthAction? Action { get; set; }

    public DateTime Time => ResponseExtensions.ToDateTime(RawTime);
    /// <summary>
    /// Closed when the action is Delete, or when Price is null because PRICE arrived as null. An
    /// omitted price keeps the sentinel, so that level is not closed.
    /// </summary>
    public bool IsClosed
    {
        get
        {
            if (Action != ValratecDepthAction.Delete)
            {
                return !Price.HasValue;
            }

            return true;
        }
    }

    /// <summary>
    /// True only for a real price; both null and the sentinel give false.
    /// </summary>
    public bool IsPriceChanged
    {
        get
        {
            if (Price.HasValue)
            {
                return Price != NoValue;
            }

            return false;
        }
    }
    
    /// <summary>
    /// Applies the same rule as IsPriceChanged to Size.
    /// </summary>
    public bool IsSizeChanged
    {
        get
        {
            if (Size.HasValue)
            {
                return Size != NoValue;
            }

            return false;
        }
    }

    public DepthLevel()
    {
        Price = NoValue;
        Size = NoValue;
    }
}
