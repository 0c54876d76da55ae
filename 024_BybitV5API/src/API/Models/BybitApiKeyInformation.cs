/*
 * Holds an API key's details as deserialized, plus account info attached afterwards. AccountType
 * is derived from the unified and uta flags alone, while IsUTAV1, IsUTAV2 and MarginMode read the
 * BybitAccountInfo stored by Update. Those three therefore depend on Update having been called
 * first.
 */
using System;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitApiKeyInformation {
  /// <summary>
  /// Stays null until Update runs; until then IsUTAV1 and IsUTAV2 report false.
  /// </summary>
  private BybitAccountInfo? info;

  [JsonPropertyName("id")] public string? Id { get; set; }

  [JsonPropertyName("userID")] public int UserId { get; set; }

  [JsonPropertyName("affiliateID")]
  public int AffiliateId { get; set; }

  [JsonPropertyName("note")] public string? Note { get; set; }

  [JsonPropertyName("apiKey")] public string? ApiKey { get; set; }

  [JsonPropertyName("readOnly")]
  public BybitPermissionType PermissionType { get; set; }

  [JsonPropertyName("permissions")] public BybitPermissions? Permission { get; set; }
  [JsonPropertyName("type")] public BybitApikeyType Type { get; set; }

  [JsonPropertyName("deadlineDay")] public int? DeadlineDay { get; set; }
  [JsonPropertyName("expiredAt")] public DateTime Expired { get; set; }
  
  [JsonPropertyName("createdAt")] public DateTime Created { get; set; }

  // https://bybit-exchange.github.io/docs/zh-TW/v5/account/account-info
  // unifiedMarginStatus is deprecated
  // determine by uta flag
  // UTA=0 & unified=0 => classic account
  // UTA 1.0 & unified=1 => UTA1.0/UTA1.0 Pro/UM
  // UTA2.0 => UTA2.0/ UTA2.0 Pro
  [JsonPropertyName("unified")]
  public byte unified { get; set; }
  [JsonPropertyName("uta")]
  public byte uta { get; set; }

  public BybitApiKeyAccountType AccountType {
    get {
      // unified is tested first, so a key with both flags set to 1 counts as UnifiedMargin; when
      // neither flag equals 1 the result is Regular.
      if (unified == 1)
        return BybitApiKeyAccountType.UnifiedMargin;
      if (uta == 1)
        return BybitApiKeyAccountType.UnifiedTrading;
      return BybitApiKeyAccountType.Regular;
    }
  }

  [JsonPropertyName("vipLevel")] public string? VipLevel { get; set; }
  
  [JsonPropertyName("mktMakerLevel")] public string? MktMakerLevel { get; set; }
  
  [JsonPropertyName("isMaster")] public bool IsMaster { get; set; }
  

  public bool IsNormalAccount 
    => AccountType == BybitApiKeyAccountType.Regular;
  public bool IsUTAV1 => info?.IsUTAV1 ?? false;
  public bool IsUTAV2 => info?.IsUTAV2 ?? false;

  /// <summary>
  /// The null-forgiving operator means reading this before Update throws NullReferenceException
  /// instead of returning a default mode.
  /// </summary>
  public BybitUnifiedMarginMode MarginMode => info!.MarginMode;

  /// <summary>
  /// Replaces any earlier account info, so later reads of the UTA and margin properties see the new
  /// object.
  /// </summary>
  public void Update(BybitAccountInfo accountInfo) { info = accountInfo; }
}
