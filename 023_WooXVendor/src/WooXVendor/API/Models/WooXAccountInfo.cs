/*
 * Holds a summary of one account as read by Newtonsoft.Json: account, alias, account mode, spot
 * and futures leverage, fee rates and position mode. Each bound property uses a camelCase key of
 * its own name, except that leverage, takerFeeRate and makerFeeRate fill the spot properties. Id
 * has no setter and mirrors Account, so it is null whenever Account was not supplied.
 */
using Newtonsoft.Json;
using WooXVendor.API;
using WooXVendor.API.Models;
namespace WooXVendor.API.Models
{
  internal class WooXAccountInfo : Core.WooXModelBase
  {
    private string account;
    private string alias;
    private WooXAccountMode? accountMode;
    private double? spotLeverage;
    private double? futuresLeverage;
    private double? spotTakerFeeRate;
    private double? spotMakerFeeRate;
    private double? futuresTakerFeeRate;
    private double? futuresMakerFeeRate;
    private WooXAccountPositionMode? positionMode;
    [JsonProperty("account")]
    public string Account
    {
      get => account;
      set => account = value;
    }

    [JsonProperty("alias")]
    public string Alias
    {
      get => alias;
      set => alias = value;
    }

    /// <summary>
    /// The key is accountMode here, whereas WooXAccountDetails fills its AccountMode from
    /// marginMode.
    /// </summary>
    [JsonProperty("accountMode")]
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

    [JsonProperty("futuresTakerFeeRate")]
    public double? FuturesTakerFeeRate
    {
      get => futuresTakerFeeRate;
      set => futuresTakerFeeRate = value;
    }

    [JsonProperty("futuresMakerFeeRate")]
    public double? FuturesMakerFeeRate
    {
      get => futuresMakerFeeRate;
      set => futuresMakerFeeRate = value;
    }

    [JsonProperty("positionMode")]
    public WooXAccountPositionMode? PositionMode
    {
      get => positionMode;
      set => positionMode = value;
    }

    /// <summary>
    /// This read-only alias for Account is never set by deserialization and follows any later
    /// change to Account.
    /// </summary>
    public string Id
    {
      get => Account;
    }
  }
}
