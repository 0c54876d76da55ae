#nullable disable
using Newtonsoft.Json;

// ReSharper disable once IdentifierTypo
namespace 낣;

/// <summary>
/// Currency still comes from Symbol, not from ContractCode.
/// </summary>
internal class ContractAccountInfo : 낰.AccountInfo
{
    private string contractCode;

    /// <summary>
    /// 계약 코드
    /// </summary>
    [JsonProperty("contract_code")]
    public string ContractCode
    {
        set => contractCode = value;
        get => contractCode;
    }
}
