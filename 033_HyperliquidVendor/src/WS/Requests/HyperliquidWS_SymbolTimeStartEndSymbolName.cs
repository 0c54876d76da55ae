/*
 * Request object for a user over a time window. Start and end serialize as 64-bit integers beside
 * the type and user keys, and the base rate weight is 20.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_SymbolTimeStartEndSymbolName : HyperliquidWS_SymbolRequest
{
    #region Properties

    public override string Type => a.m.낒낢();

    protected override int BaseRateWeight => 20;
    [JsonProperty(PropertyName = "startTime")]
    public long StartTime { get; set; }
    [JsonProperty(PropertyName = "endTime")]
    public long EndTime { get; set; }

    #endregion

    #region Constructors

    public HyperliquidWS_SymbolTimeStartEndSymbolName(string user, long startTime, long endTime) : base(user)
    {
        StartTime = startTime;
        EndTime = endTime;
    }

    #endregion
}
