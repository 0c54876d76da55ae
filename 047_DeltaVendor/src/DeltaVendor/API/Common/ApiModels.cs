/*
 * Plain data holders that System.Text.Json fills from the vendor's JSON, with each property bound
 * to one snake_case or single-letter key through JsonPropertyName. ProductSpecs is nested inside
 * ProductInfo, while the other types stand alone and share no state or call order. Numbers are
 * double?, so a missing or null key reads as null rather than 0, while non-nullable
 * DeltaIdentifier, bool and DateTime members fall back to their default. Where the payload sends
 * an enum or a timestamp as raw text or a number, the raw value is stored and a read-only property
 * converts it on every read.
 */
using System;
using DeltaVendor.API.Models;
using DeltaVendor.API.Products;
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Common
{
 /// <summary>
 /// Order limits read from a product's product_specs object; if only_reduce_only_orders_allowed is
 /// absent, the flag stays false.
 /// </summary>
 internal sealed class ProductSpecs
 {
 private double? maxOrderSize;
 [JsonPropertyName("max_order_size")]
 public double? MaxOrderSize { get => maxOrderSize ; set => maxOrderSize = value; }
 private double? minOrderSize;
 [JsonPropertyName("min_order_size")]
 public double? MinOrderSize { get => minOrderSize ; set => minOrderSize = value; }
 private bool onlyReduceOnlyOrdersAllowed;
 [JsonPropertyName("only_reduce_only_orders_allowed")]
 public bool OnlyReduceOnlyOrdersAllowed { get => onlyReduceOnlyOrdersAllowed ; set => onlyReduceOnlyOrdersAllowed = value; }
 }

 internal class UserProfile
 {
 private DeltaIdentifier id;
 [JsonPropertyName("id")]
 public DeltaIdentifier Id { get => id ; set => id = value; }
 private string? accountName;
 [JsonPropertyName("account_name")]
 public string? AccountName { get => accountName ; set => accountName = value; }
 private string? email;
 [JsonPropertyName("email")]
 public string? Email { get => email ; set => email = value; }
 private bool isSubAccount;
 [JsonPropertyName("is_sub_account")]
 public bool IsSubAccount { get => isSubAccount ; set => isSubAccount = value; }
 private string? marginMode;
 [JsonPropertyName("margin_mode")]
 public string? MarginMode { get => marginMode ; set => marginMode = value; }
 /// <summary>
 /// CreatedAt and RegistrationDate are non-nullable, so an absent key yields default(DateTime),
 /// which is DateTime.MinValue, rather than null.
 /// </summary>
 private DateTime createdAt;
 [JsonPropertyName("created_at")]
 public DateTime CreatedAt { get => createdAt ; set => createdAt = value; }
 private DateTime registrationDate;
 [JsonPropertyName("registration_date")]
 public DateTime RegistrationDate { get => registrationDate ; set => registrationDate = value; }
 private double? maxSubAccountsLimit;
 [JsonPropertyName("max_sub_accounts_limit")]
 public double? MaxSubAccountsLimit { get => maxSubAccountsLimit ; set => maxSubAccountsLimit = value; }
 }

 /// <summary>
 /// Pairs a product id with the price the payload sends under the key spot_price, not
 /// spot_index_price.
 /// </summary>
 internal class SpotIndexPriceData
 {
 private double? spotIndexPrice;
 [JsonPropertyName("spot_price")]
 public double? SpotIndexPrice { get => spotIndexPrice ; set => spotIndexPrice = value; }
 private DeltaIdentifier productId;
 [JsonPropertyName("product_id")]
 public DeltaIdentifier ProductId { get => productId ; set => productId = value; }
 }

 /// <summary>
 /// Trade record keyed by single letters; S (side) and s (size) differ only by case, so the two
 /// attributes must stay distinct for each value to land in the right member.
 /// </summary>
 internal class UserTrade
 {
 private string? tradeId;
 [JsonPropertyName("f")]
 public string? TradeId { get => tradeId ; set => tradeId = value; }
 private DeltaIdentifier userId;
 [JsonPropertyName("u")]
 public DeltaIdentifier UserId { get => userId ; set => userId = value; }
 private DeltaIdentifier orderId;
 [JsonPropertyName("o")]
 public DeltaIdentifier OrderId { get => orderId ; set => orderId = value; }
 [JsonPropertyName("S")]
 public string? RawSide;
 /// <summary>
 /// Re-derived from RawSide through EnumConverter on each read with no caching, so changing RawSide
 /// changes Side at once.
 /// </summary>
 public DeltaOrderSide Side => EnumConverter.ToOrderSide(RawSide);
 private double? size;
 [JsonPropertyName("s")]
 public double? Size { get => size ; set => size = value; }
 private double? price;
 [JsonPropertyName("p")]
 public double? Price { get => price ; set => price = value; }
 private string? clientOrderId;
 [JsonPropertyName("c")]
 public string? ClientOrderId { get => clientOrderId ; set => clientOrderId = value; }
 [JsonPropertyName("t")]
 public long RawTime;
 /// <summary>
 /// Built from RawTime through TimeConverter on every read; RawTime stays 0 when the t key is
 /// absent, and that 0 is still passed to the converter.
 /// </summary>
 public DateTime Time => TimeConverter.FromUnixTime(RawTime);
 private string? productName;
 [JsonPropertyName("sy")]
 public string? ProductName { get => productName ; set => productName = value; }
 }

 /// <summary>
 /// Per-asset wallet figures; every amount is double?, so code that adds them up has to decide how
 /// to treat a null.
 /// </summary>
 internal class WalletBalance
 {
 private DeltaIdentifier id;
 [JsonPropertyName("id")]
 public DeltaIdentifier Id { get => id ; set => id = value; }
 private DeltaIdentifier assetId;
 [JsonPropertyName("asset_id")]
 public DeltaIdentifier AssetId { get => assetId ; set => assetId = value; }
 private string? assetSymbol;
 [JsonPropertyName("asset_symbol")]
 public string? AssetSymbol { get => assetSymbol ; set => assetSymbol = value; }
 private double? availableBalance;
 [JsonPropertyName("available_balance")]
 public double? AvailableBalance { get => availableBalance ; set => availableBalance = value; }
 private double? balance;
 [JsonPropertyName("balance")]
 public double? Balance { get => balance ; set => balance = value; }
 private double? orderMargin;
 [JsonPropertyName("order_margin")]
 public double? OrderMargin { get => orderMargin ; set => orderMargin = value; }
 private double? positionMargin;
 [JsonPropertyName("position_margin")]
 public double? PositionMargin { get => positionMargin ; set => positionMargin = value; }
 private double? commission;
 [JsonPropertyName("commission")]
 public double? Commission { get => commission ; set => commission = value; }
 private DeltaIdentifier userId;
 [JsonPropertyName("user_id")]
 public DeltaIdentifier UserId { get => userId ; set => userId = value; }
 }
}
