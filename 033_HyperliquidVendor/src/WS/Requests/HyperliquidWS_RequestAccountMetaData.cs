/*
 * Request object that serializes a type string and a dex field, with a base rate weight of 1.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_RequestAccountMetaData : HyperliquidWS_RequestObject
{
    #region Properties

    public override string Type => a.m.낒넄();

    protected override int BaseRateWeight => 1;
    [JsonProperty(PropertyName = "dex")]
    public string DEX { get; set; }

    #endregion

    #region Constructors

    /// <summary>
    /// DEX starts as an empty string rather than null, so a fresh request writes it as a string.
    /// </summary>
    public HyperliquidWS_RequestAccountMetaData()
    {
        DEX = string.Empty;
    }

    #endregion
}
