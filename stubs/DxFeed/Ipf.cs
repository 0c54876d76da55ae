// Stand-in for the dxFeed .NET API's instrument profiles (com.dxfeed.ipf) and time helper (com.dxfeed.api.Tools) as
// 070_DxFeedVendor calls them. InstrumentProfileReader fetches an instrument-profile text answer over HTTP(S) with
// basic credentials and reads it: header lines "#TYPE::=FIELD,FIELD,..." name the columns of the lines "TYPE,value,...".
using System.Globalization;
using System.Net.Http.Headers;
using System.Text;

namespace com.dxfeed.api
{
    public static class Tools
    {
        public static DateTime UnixTimeToDate(long milliseconds) => DateTime.UnixEpoch.AddMilliseconds(milliseconds);
    }
}

namespace com.dxfeed.ipf
{
    public class InstrumentProfile
    {
        private readonly Dictionary<string, string> fields = new(StringComparer.Ordinal);

        public string GetField(string name) => fields.TryGetValue(name, out var v) ? v : string.Empty;
        public void SetField(string name, string value) => fields[name] = value ?? string.Empty;

        private double Num(string name) => double.TryParse(GetField(name), NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : 0;

        /// <summary>Dates are held as "yyyy-MM-dd" and given as days since 1970-01-01 (0 when absent).</summary>
        private long Day(string name) => DateTime.TryParseExact(GetField(name), "yyyy-MM-dd", CultureInfo.InvariantCulture,
            DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var d) ? (long)(d - DateTime.UnixEpoch).TotalDays : 0;

        public string GetTypeName() => GetField("TYPE");
        public string GetSymbol() => GetField("SYMBOL");
        public string GetDescription() => GetField("DESCRIPTION");
        public string GetLocalSymbol() => GetField("LOCAL_SYMBOL");
        public string GetCountry() => GetField("COUNTRY");
        public string GetOPOL() => GetField("OPOL");
        public string GetExchanges() => GetField("EXCHANGES");
        public string GetCurrency() => GetField("CURRENCY");
        public string GetBaseCurrency() => GetField("BASE_CURRENCY");
        public string GetCFI() => GetField("CFI");
        public string GetISIN() => GetField("ISIN");
        public string GetSEDOL() => GetField("SEDOL");
        public string GetCUSIP() => GetField("CUSIP");
        public int GetICB() => (int)Num("ICB");
        public int GetSIC() => (int)Num("SIC");
        public double GetMultiplier() => Num("MULTIPLIER");
        public void SetMultiplier(double value) => SetField("MULTIPLIER", value.ToString(CultureInfo.InvariantCulture));
        public string GetProduct() => GetField("PRODUCT");
        public string GetUnderlying() => GetField("UNDERLYING");
        public double GetSPC() => Num("SPC");
        public string GetMMY() => GetField("MMY");
        public long GetExpiration() => Day("EXPIRATION");
        public long GetLastTrade() => Day("LAST_TRADE");
        public double GetStrike() => Num("STRIKE");
        public string GetExpirationStyle() => GetField("EXPIRATION_STYLE");
        public string GetSettlementStyle() => GetField("SETTLEMENT_STYLE");
        public string GetPriceIncrements() => GetField("PRICE_INCREMENTS");
        public string GetTradingHours() => GetField("TRADING_HOURS");
    }

    public class InstrumentProfileReader
    {
        public IList<InstrumentProfile> ReadFromFile(string address, string user, string password, CancellationToken token = default)
        {
            using var client = new HttpClient();
            if (!string.IsNullOrEmpty(user))
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic",
                    Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password)));
            var text = client.GetStringAsync(address, token).GetAwaiter().GetResult();
            return Read(new StringReader(text));
        }

        public IList<InstrumentProfile> Read(TextReader reader)
        {
            var result = new List<InstrumentProfile>();
            var formats = new Dictionary<string, string[]>();
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (line.Length == 0)
                    continue;
                if (line[0] == '#')
                {
                    var sep = line.IndexOf("::=", StringComparison.Ordinal);
                    if (sep > 1)
                        formats[line.Substring(1, sep - 1)] = SplitCsv(line.Substring(sep + 3));
                    continue;
                }
                var values = SplitCsv(line);
                if (!formats.TryGetValue(values[0], out var names))
                    continue;
                var profile = new InstrumentProfile();
                for (var i = 0; i < names.Length && i < values.Length; i++)
                    profile.SetField(names[i], values[i]);
                result.Add(profile);
            }
            return result;
        }

        private static string[] SplitCsv(string line)
        {
            var items = new List<string>();
            var sb = new StringBuilder();
            var quoted = false;
            for (var i = 0; i < line.Length; i++)
            {
                var c = line[i];
                if (c == '"')
                {
                    if (quoted && i + 1 < line.Length && line[i + 1] == '"') { sb.Append('"'); i++; }
                    else quoted = !quoted;
                }
                else if (c == ',' && !quoted) { items.Add(sb.ToString()); sb.Clear(); }
                else sb.Append(c);
            }
            items.Add(sb.ToString());
            return items.ToArray();
        }
    }
}
