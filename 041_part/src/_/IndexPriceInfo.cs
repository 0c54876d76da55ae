using Newtonsoft.Json;

namespace 낰;

/// <summary>
/// 지수 가격 정보
/// </summary>
internal class IndexPriceInfo
{
    [JsonProperty("contract_code")]
    internal string contractCode;

    [JsonProperty("symbol")]
    internal string symbol;

    private double price;

    /// <summary>
    /// 기호
    /// 예 – btcusdt, bch3ustd
    /// </summary>
    public string Symbol { get => contractCode ?? symbol; }

    /// <summary>
    /// 지수 가격
    /// </summary>
    [JsonProperty("index_price")]
    public double Price
    {
        set => price = value;
        get => price;
    }
}
