/*
 * Deserialization target for one balance record. It maps snake_case JSON names onto properties,
 * each of which reads and writes a private backing field.
 */
using System.Text.Json.Serialization;
using DeltaVendor.API.Models;
namespace DeltaVendor.API.Responses;
/// <summary>
/// Represents a response containing user balance information.
/// </summary>
internal class DeltaGetAccountBalancesResponse
{
    /// <summary>
    /// If a DeltaIdentifierJsonConverter is registered, ids sent either as numbers or as numeric
    /// strings are accepted.
    /// </summary>
    [JsonPropertyName("user_id")]
    public DeltaIdentifier UserId
    {
        get => m_userId;
        set => m_userId = value;
    }

    /// <summary>
    /// The type is a non-nullable DateTime, so NullableDateTimeJsonConverter, whose CanConvert
    /// matches only DateTime?, does not apply to this property.
    /// </summary>
    [JsonPropertyName("created_at")]
    public DateTime CreateAt
    {
        get => m_createAt;
        set => m_createAt = value;
    }

    [JsonPropertyName("product_id")]
    public DeltaIdentifier ProductId
    {
        get => m_productId;
        set => m_productId = value;
    }

    /// <summary>
    /// The JSON "uuid" value is stored as Id.
    /// </summary>
    [JsonPropertyName("uuid")]
    public string Id
    {
        get => m_id;
        set => m_id = value;
    }

    [JsonPropertyName("fund_id")]
    public string FundId
    {
        get => m_fundId;
        set => m_fundId = value;
    }

    /// <summary>
    /// If NullableDoubleJsonConverter is registered, an amount sent as "12.5" parses and an empty
    /// string becomes null. Balance below behaves the same way.
    /// </summary>
    [JsonPropertyName("amount")]
    public double? Amount
    {
        get => m_amount;
        set => m_amount = value;
    }

    [JsonPropertyName("balance")]
    public double? Balance
    {
        get => m_balance;
        set => m_balance = value;
    }
    private DeltaIdentifier m_userId;
    private DateTime m_createAt;
    private DeltaIdentifier m_productId;
    /// <summary>
    /// These string fields stay null when the JSON leaves out their keys.
    /// </summary>
    private string m_id;
    private string m_fundId;
    private double? m_amount;
    private double? m_balance;
}
