/*
 * Holds one asset history record that Newtonsoft.Json fills from snake_case keys, some of them
 * renamed, such as application_id to AppId and target_address to Target. Numbers and enums are
 * nullable, so a key missing from the payload leaves null rather than zero. The two timestamps are
 * stored raw as doubles in internal fields and are turned into DateTime values by
 * WooXUtils.ToDateTime each time CreatedTime or UpdatedTime is read.
 */
using Newtonsoft.Json;
using System;
using WooXVendor.API;
using WooXVendor.API.Core;
namespace WooXVendor.API.Core
{
  internal class WooXAssetHistoryItem
  {
    private string id;
    private string externalId;
    private string appId;
    private string txId;
    private string token;
    private string target;
    private string source;
    private WooXAssetHistoryType? type;
    private WooXAssetHistoryTokenSide? tokenSide;
    private WooXAssetHistoryStatus? status;
    private double? amount;
    private string feeToken;
    private double? feeAmount;
    /// <summary>
    /// JsonProperty lets Newtonsoft.Json bind this non-public field. CreatedTime below has no
    /// setter and no attribute, so this field is the only place the incoming value lands.
    /// </summary>
    [JsonProperty("created_time")]
    internal double? createdTime;
    [JsonProperty("updated_time")]
    internal double? updatedTime;
    [JsonProperty("id")]
    public string Id
    {
      get => id;
      set => id = value;
    }

    [JsonProperty("external_id")]
    public string ExternalId
    {
      get => externalId;
      set => externalId = value;
    }

    [JsonProperty("application_id")]
    public string AppId
    {
      get => appId;
      set => appId = value;
    }

    [JsonProperty("tx_id")]
    public string TxId
    {
      get => txId;
      set => txId = value;
    }

    [JsonProperty("token")]
    public string Token
    {
      get => token;
      set => token = value;
    }

    [JsonProperty("target_address")]
    public string Target
    {
      get => target;
      set => target = value;
    }

    [JsonProperty("source_address")]
    public string Source
    {
      get => source;
      set => source = value;
    }

    [JsonProperty("type")]
    public WooXAssetHistoryType? Type
    {
      get => type;
      set => type = value;
    }

    [JsonProperty("token_side")]
    public WooXAssetHistoryTokenSide? TokenSide
    {
      get => tokenSide;
      set => tokenSide = value;
    }

    [JsonProperty("status")]
    public WooXAssetHistoryStatus? Status
    {
      get => status;
      set => status = value;
    }

    [JsonProperty("amount")]
    public double? Amount
    {
      get => amount;
      set => amount = value;
    }

    [JsonProperty("fee_token")]
    public string FeeToken
    {
      get => feeToken;
      set => feeToken = value;
    }

    [JsonProperty("fee_amount")]
    public double? FeeAmount
    {
      get => feeAmount;
      set => feeAmount = value;
    }

    /// <summary>
    /// The value is converted again on every read and nothing is cached, so a change to createdTime
    /// shows up here at once.
    /// </summary>
    public DateTime? CreatedTime
    {
      get => WooXUtils.ToDateTime(createdTime);
    }

    public DateTime? UpdatedTime
    {
      get => WooXUtils.ToDateTime(updatedTime);
    }
  }
}
