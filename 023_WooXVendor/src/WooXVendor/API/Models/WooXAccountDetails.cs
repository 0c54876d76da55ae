/*
 * Holds account settings and per-symbol positions read by Newtonsoft.Json, where several JSON keys
 * differ from the property names: marginMode fills AccountMode, leverage fills SpotLeverage, and
 * the taker and maker rates without a prefix are the spot rates. The fields resemble those of
 * WooXAccountInfo, but the keys are not the same, so a payload shaped for one class can leave
 * properties of the other null.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using WooXVendor.API;
using WooXVendor.Models.Private;
using WooXVendor.API.Models;
namespace WooXVendor.API.Models
{
  internal class WooXAccountDetails : Core.WooXModelBase
  {
    private WooXAccountMode? accountMode;
    private double? spotLeverage;
    private double? marginRate;
    private double? futuresLeverage;
    private double? spotTakerFeeRate;
    private double? spotMakerFeeRate;
    private double? futuresTakerFeeRate;
    private double? futuresMakerFeeRate;
    private IDictionary<string, WooXPositionInfo> positions;
    private WooXAccountPositionMode? positionMode;
    [JsonProperty("marginMode")]
    public WooXAccountMode? AccountMode
    {
      get => accountMode;
      set => accountMode = value;
    }

    [JsonProperty("leverage")]
    public double? SpotLeverage
    {
      get => spotLeverage;
      set => spotLeverage = value;
    }

    [JsonProperty("marginRate")]
    public double? MarginRate
    {
      get => marginRate;
      set => marginRate = value;
    }

    [JsonProperty("futuresLeverage")]
    public double? FuturesLeverage
    {
      get => futuresLeverage;
      set => futuresLeverage = value;
    }

    [JsonProperty("takerFeeRate")]
    public double? SpotTakerFeeRate
    {
      get => spotTakerFeeRate;
      set => spotTakerFeeRate = value;
    }

    [JsonProperty("makerFeeRate")]
    public double? SpotMakerFeeRate
    {
      get => spotMakerFeeRate;
      set => spotMakerFeeRate = value;
    }

    /// <summary>
    /// Futures fee rates come from futuresApiTakerFeeRate and futuresApiMakerFeeRate here, whereas
    /// WooXAccountInfo reads futuresTakerFeeRate and futuresMakerFeeRate.
    /// </summary>
    [JsonProperty("futuresApiTakerFeeRate")]
    public double? FuturesTakerFeeRate
    {
      get => futuresTakerFeeRate;
      set => futuresTakerFeeRate = value;
    }

    [JsonProperty("futuresApiMakerFeeRate")]
    public double? FuturesMakerFeeRate
    {
      get => futuresMakerFeeRate;
      set => futuresMakerFeeRate = value;
    }

    [JsonProperty("positions")]
    public IDictionary<string, WooXPositionInfo> Positions
    {
      get => positions;
      set => positions = value;
    }

    /// <summary>
    /// Without a JsonProperty attribute, Newtonsoft.Json binds this by its own name, matched
    /// without regard to case when reading.
    /// </summary>
    public WooXAccountPositionMode? PositionMode
    {
      get => positionMode;
      set => positionMode = value;
    }
  }
}
