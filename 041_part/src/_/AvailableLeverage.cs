/*
 * Maps a leverage-availability JSON record, turns its comma-separated rate string into integers,
 * and takes the symbol from either of two fields.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace 낰;

/// <summary>
/// 레버리지 정보
/// </summary>
internal class AvailableLeverage
{
    [JsonProperty("contract_code")]
    internal string contractCode;

    [JsonProperty("symbol")]
    internal string symbol;

    [JsonProperty("available_level_rate")]
    public string AvailableLevelRate;

    public int[] AvailableLevelRates
    {
        get
        {
            if (string.IsNullOrEmpty(AvailableLevelRate))
                return new int[0];

            var result = new List<int>();
            // Entries that fail int parsing are skipped, so "5,,10" yields [5, 10].
            foreach (var value in AvailableLevelRate.Split(','))
            {
                if (int.TryParse(value, out var rate))
                    result.Add(rate);
            }
            return result.ToArray();
        }
    }

    /// <summary>
    /// 기호
    /// 예 – btcusdt, bch3ustd
    /// </summary>
    public string Symbol { get => contractCode ?? symbol; }
}
