using Newtonsoft.Json;

namespace 낰;

/// <summary>
/// 레버리지 정보
/// </summary>
internal class LeverageInfo
{
    private string symbol;
    private string contractCode;
    private int leverRate;

    #region Properties

    /// <summary>
    /// 심볼
    /// </summary>
    [JsonProperty("symbol")]
    public string Symbol
    {
        get { return symbol; }
        set { symbol = value; }
    }

    /// <summary>
    /// 계약 코드
    /// </summary>
    [JsonProperty("contract_code")]
    public string ContractCode
    {
        get { return contractCode; }
        set { contractCode = value; }
    }

    /// <summary>
    /// 최대 레버리지
    /// </summary>
    [JsonProperty("lever_rate")]
    public int LeverRate
    {
        get { return leverRate; }
        set { leverRate = value; }
    }

    #endregion Properties
}
