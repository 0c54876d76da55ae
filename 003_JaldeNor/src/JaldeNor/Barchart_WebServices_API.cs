/*
 * Wraps the remote quote services behind blocking calls. The constructor logs in with the given
 * user and password and keeps the returned server settings, and every history request then uses
 * the history server from those settings. Instrument lookups and exchange listings fetch XML and
 * turn each instrument element into a BarchartWebServicesInstrument; exchange listings are cached
 * on disk for 24 hours. Daily ladder, minute bars and ticks arrive as comma-separated lines that
 * are parsed into bar and tick items, and ticks are fetched one calendar day per request. Option
 * chains arrive as JSON and are kept in memory per root symbol for the life of the instance.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace JaldeNor
{
    /// <summary>
    /// Provides API for quote downloading 
    /// </summary>
    internal sealed class Barchart_WebServices_API
    {
		/// <summary>
		/// Set by the constructor from the login response, and null when the login status is not
		/// valid. The history methods read PrimaryHistoryServerURL from it, so they depend on the
		/// constructor having received a valid login.
		/// </summary>
		public BarChartWebServicesUserSettings UserSettings { get; set; }

        /// <summary>
        /// Fixed culture for parsing numbers and dates from server text, so the machine's culture
        /// cannot change the result; for example "1.25" always parses as 1.25, even where a comma
        /// is the local decimal separator.
        /// </summary>
        private static readonly System.Globalization.CultureInfo EnglishFormatProvider = new("en-US");

        /// <summary>
        /// Static cache keyed by the timezone_name text of instrument data. It is shared by all
        /// instances and filled only by GetTimeZone.
        /// </summary>
        private static readonly Dictionary<string, TimeZone> TimeZones = new();
        /// <summary>
        /// Fallback zone that GetTimeZone uses when it cannot find the system zone for a mapped id.
        /// </summary>
        private static readonly TimeZone TimeZoneEastern = new(TimeZoneType.Ofset, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"));
        
        #region API

        #region Services

        // The login and instrument/option services' hosts (settable, so a run can point the client at another server).
        internal static string LoginServer = "http://www.ddfplus.com";
        internal static string ExtrasServer = "http://extras.ddfplus.com";

        /// <summary>
        /// The callers escape the credentials before formatting them into this template.
        /// </summary>
        private static string ServiceLogin => LoginServer + "/getusersettings.php?username={0}&password={1}";
        private static string ServiceInstruments => ExtrasServer + "/instruments/?lookup={0}";
        private static string ServiceInstrumentsExchange => ExtrasServer + "/instruments/?exchange={0}";
        /// <summary>
        /// In the history templates, {0} is the history server URL. GetUserSettings strips its
        /// trailing slashes, so joining it with "/" gives exactly one slash before the path.
        /// </summary>
        private const string ServiceHistoryLadder = "{0}/queryeod.ashx?username={1}&password={2}&symbol={3}&start={4}&end={5}&data=daily&order=asc";
        /// <summary>
        /// {6} is the bar interval in minutes. GetHistoryBars formats start and end with the
        /// sortable "s" pattern.
        /// </summary>
        private const string ServiceHistoryBars = "{0}/queryminutes.ashx?username={1}&password={2}&symbol={3}&start={4}&end={5}&interval={6}&order=asc";
        private const string ServiceHistoryTicks = "{0}/queryticks.ashx?username={1}&password={2}&symbol={3}&start={4}&end={5}";
        private static string ServiceOptionChains => ExtrasServer + "/json/options/?root={0}";

        #endregion

        /// <summary>
        /// Parsed option series cached per root symbol. Once a root is filled, GetOptionChains
        /// returns the same list object for it without making a new request.
        /// </summary>
        private readonly Dictionary<string, List<BarChartWebServiesOptionSerie>> preloadedOptions = new();

        private readonly string user;
        private readonly string password;

        /// <summary>
        /// Constructor
        /// </summary>
        public Barchart_WebServices_API(string u, string p)
        {
            user = u;
            password = p;
	        // This makes a blocking HTTP call, so constructing the object needs network access and
	        // throws if the login request fails.
	        UserSettings = GetUserSettings();
        }

        /// <summary>
        /// Returns available exchanges information
        /// </summary>
        public static List<BarchartWebServicesInstrument> GetAvailableInstruments(string request, string tempFolder)
        {
            var instruments = new List<BarchartWebServicesInstrument>();

            const int cacheHours = 24;

            // The cache file name is the request text plus a fixed suffix, so each exchange query
            // gets its own file in tempFolder.
            var serverStatusPath = Path.Combine(tempFolder, request + LocalConstants.ServerStatusFile);
            XElement imstrumentsXml = null;
            if (File.Exists(serverStatusPath))
            {
                try
                {
                    // The file time is converted from local time to UTC before the comparison. A
                    // file written 23.5 hours ago is reused, while one written 25 hours ago is
                    // downloaded again.
                    if ((DateTime.UtcNow - File.GetLastWriteTime(serverStatusPath).ToUniversalTime()).TotalHours < cacheHours)
                    {
                        imstrumentsXml = XElement.Load(serverStatusPath);
                    }
                }
                catch (Exception ex)
                {
                    // An unreadable or corrupt cache file is only logged and leaves imstrumentsXml
                    // null, so the code below falls through to a fresh download.
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (imstrumentsXml == null)
            {
                // Download failures are not caught and propagate to the caller; only the save
                // below is guarded.
                imstrumentsXml = GetXmlFromUrl(string.Format(ServiceInstrumentsExchange, request));
                try
                {
                    // Saving is best effort. A failure to create the folder or write the file is
                    // logged, and the freshly downloaded XML is still used.
                    if (!Directory.Exists(Path.GetDirectoryName(serverStatusPath)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(serverStatusPath));
                    }
                    imstrumentsXml.Save(serverStatusPath);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            // Elements with an empty symbol are dropped, because CreateInstrumentFromNode returns
            // null for them.
            foreach (var rs in imstrumentsXml.Elements(LocalConstants.InstrumentsElement))
            {
                var item = CreateInstrumentFromNode(rs);
                if (item != null)
                {
                    instruments.Add(item);
                }
            }

            return instruments;
        }

        /// <summary>
        /// Returns Instrument from remote service by symbol
        /// </summary>
        public static BarchartWebServicesInstrument GetInstrument(string symbol)
        {
            // Returns the first instrument element that has a non-empty symbol, or null when the
            // lookup yields none.
            var xml = GetXmlFromUrl(string.Format(ServiceInstruments, symbol));
            foreach (var rs in xml.Elements(LocalConstants.InstrumentsElement))
            {
                var item = CreateInstrumentFromNode(rs);
                if (item != null)
                {
                    return item;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns history bars for symbol for special date range
        /// </summary>
        public List<BarChartWebServicesBar> GetHistoryLadder(string symbol, DateTime start, DateTime end)
        {
            // Dates are sent as day-only yyyyMMdd, so the time parts of start and end have no
            // effect on the request.
            var lines = SendRequest(string.Format(ServiceHistoryLadder, UserSettings.PrimaryHistoryServerURL, Uri.EscapeDataString(user ?? string.Empty), Uri.EscapeDataString(password ?? string.Empty), symbol, start.ToString("yyyyMMdd"), end.ToString("yyyyMMdd")));

            var list = new List<BarChartWebServicesBar>();

            for (int i = 0; i < lines.Length; ++i)
            {
                string[] tokens = lines[i].Split(',');

                // Lines with fewer than seven fields, such as blank lines, are skipped. In daily
                // lines the date is in field 1 and field 0 is not read.
                if (tokens.Length >= 7)
                {
                    BarChartWebServicesBar bar = new BarChartWebServicesBar();

                    // A line that has seven fields but a malformed date or number throws, which
                    // ends the whole call rather than skipping that line.
                    bar.Time = DateTime.ParseExact(tokens[1], "yyyyMMdd", EnglishFormatProvider);
                    bar.Open = double.Parse(tokens[2], EnglishFormatProvider);
                    bar.High = double.Parse(tokens[3], EnglishFormatProvider);
                    bar.Low = double.Parse(tokens[4], EnglishFormatProvider);
                    bar.Close = double.Parse(tokens[5], EnglishFormatProvider);
                    bar.Volume = double.Parse(tokens[6], EnglishFormatProvider);

                    list.Add(bar);
                }
            }

            return list;
        }

        /// <summary>
        /// Returns history bars for symbol for special date range
        /// </summary>
        public List<BarChartWebServicesBar> GetHistoryBars(string symbol, DateTime start, DateTime end, int minutes = 1)
        {
            // Start and end are sent in the "s" form, yyyy-MM-ddTHH:mm:ss, with no zone marker.
            // The minutes value defaults to one.
            var lines = SendRequest(string.Format(ServiceHistoryBars, UserSettings.PrimaryHistoryServerURL, Uri.EscapeDataString(user ?? string.Empty), Uri.EscapeDataString(password ?? string.Empty), symbol, start.ToString("s"), end.ToString("s"), minutes));

            var list = new List<BarChartWebServicesBar>();

            for (int i = 0; i < lines.Length; ++i)
            {
                string[] tokens = lines[i].Split(',');

                if (tokens.Length >= 7)
                {
                    BarChartWebServicesBar bar = new BarChartWebServicesBar();

                    // Minute lines carry the timestamp in field 0, unlike daily lines, and field 1
                    // is not read.
                    bar.Time = DateTime.ParseExact(tokens[0], "yyyy/MM/dd HH:mm:ss", EnglishFormatProvider);
                    bar.Open = double.Parse(tokens[2], EnglishFormatProvider);
                    bar.High = double.Parse(tokens[3], EnglishFormatProvider);
                    bar.Low = double.Parse(tokens[4], EnglishFormatProvider);
                    bar.Close = double.Parse(tokens[5], EnglishFormatProvider);
                    bar.Volume = double.Parse(tokens[6], EnglishFormatProvider);

                    list.Add(bar);
                }
            }

            return list;
        }

        /// <summary>
        /// Returns history ticks for symbol for special date range
        /// </summary>
        public List<BarChartWebServicesTick> GetHistoryTicks(string symbol, DateTime start, DateTime end)
        {
            var list = new List<BarChartWebServicesTick>(); 

            // Makes one request per calendar day. Each pass ends the window at 23:59:59.999 of the
            // cursor's day or at end, whichever comes first, then moves the cursor to midnight of
            // the next day. For example, day D 10:00 to day D+2 05:00 gives three requests: D
            // 10:00–23:59:59.999, D+1 00:00–23:59:59.999, and D+2 00:00–05:00.
            DateTime cursor = start;

            DateTime buf = start;
            // When start is not before end the loop never runs and an empty list is returned.
            while (buf < end)
            {
                buf = new DateTime(cursor.Year, cursor.Month, cursor.Day, 23, 59, 59, 999, DateTimeKind.Utc);

                if (buf > end)
                    buf = end;

                list.AddRange(GetDayHistoryTicks(symbol, cursor, buf));

                // The cursor is derived from buf, not from the old cursor. After the final window
                // buf equals end, which stops the loop.
                cursor = new DateTime(buf.Year, buf.Month, buf.Day, 0, 0, 0, 0, DateTimeKind.Utc).AddDays(1);
            }

            return list;
        }

        /// <summary>
        /// Returns option chains for symbol
        /// </summary>
        public List<BarChartWebServiesOptionSerie> GetOptionChains(string symbol)
        {
            // The cache is checked before any request, so a root that is already loaded costs no
            // network call. A hit returns the stored list itself, so any change a caller makes to
            // it is seen by later callers.
            if (preloadedOptions.TryGetValue(symbol, out var chains))
                return chains;

            var list = new List<BarChartWebServiesOptionSerie>();

            var data = GetJson(string.Format(ServiceOptionChains, symbol));

            // The response is an object keyed by the requested root, whose properties are series
            // objects keyed by series name.
            JObject obj = (JObject)data[symbol];
            foreach (var item in obj)
            {
                var s = new BarChartWebServiesOptionSerie();
                s.Name = item.Key;

                // Expiration is accepted either as yyyyMMdd or with a time of day, and
                // AssumeUniversal reads the text as UTC. A series whose date fits neither format
                // is logged and left out of the result.
                if (DateTime.TryParseExact(item.Value["symbol_expire"].ToString(), "yyyyMMdd", EnglishFormatProvider, DateTimeStyles.AssumeUniversal, out var rs))
                {
                    s.ExpirationDate = rs;
                }
                else if (DateTime.TryParseExact(item.Value["symbol_expire"].ToString(), "yyyyMMdd HH:mm:ss", EnglishFormatProvider, DateTimeStyles.AssumeUniversal, out var date))
                {
                    s.ExpirationDate = date;
                }
                else
                {
                    Core.Instance.Loggers.Log("Can't parse symbol expire date: " + item.Value["symbol_expire"].ToString(), LoggingLevel.System);
                    continue;
                }
                s.UnderlyingFuture = item.Value["underlier_name"].ToString();

                // Each property under options is one strike entry. Its name becomes the option
                // name, and its value holds strike and option_type, where "p" marks a put and any
                // other value a call.
                foreach (JProperty i in item.Value["options"])
                {
                    BarChartWebServiesOptionStrike opt = new BarChartWebServiesOptionStrike();

                    opt.Name = i.Name;
                    opt.Strike = (double)i.First["strike"];
                    opt.IsPut = i.First["option_type"].ToString() == "p";

                    s.Strikes.Add(opt);
                }

                // Strikes are sorted ascending. OrderBy is stable, so a put and a call at the same
                // strike keep their arrival order next to each other.
                s.Strikes = s.Strikes.OrderBy(opt => opt.Strike).ToList();
                list.Add(s);
            }
            // Only a fully parsed response reaches the cache. An exception above leaves the cache
            // unchanged, so the next call for that root tries again.
            preloadedOptions[symbol] = list;

            return list;
        }
        #endregion

        #region Private methods

        /// <summary>
        /// Tick lines need at least five fields: field 0 is the timestamp with milliseconds, field
        /// 3 is the price and field 4 is the size. Fields 1 and 2 are not read.
        /// </summary>
        private List<BarChartWebServicesTick> GetDayHistoryTicks(string symbol, DateTime start, DateTime end)
        {
            var lines = SendRequest(string.Format(ServiceHistoryTicks, UserSettings.PrimaryHistoryServerURL, Uri.EscapeDataString(user ?? string.Empty), Uri.EscapeDataString(password ?? string.Empty), symbol, start.ToString("s"), end.ToString("s")));

            List<BarChartWebServicesTick> list = new List<BarChartWebServicesTick>();

            for (int i = 0; i < lines.Length; ++i)
            {
                string[] tokens = lines[i].Split(',');

                if (tokens.Length >= 5)
                {
                    BarChartWebServicesTick bar = new BarChartWebServicesTick();

                    bar.Time = DateTime.ParseExact(tokens[0], "yyyy/MM/dd HH:mm:ss.fff", EnglishFormatProvider);
                    bar.Price = double.Parse(tokens[3], EnglishFormatProvider);
                    bar.Size = double.Parse(tokens[4], EnglishFormatProvider);

                    list.Add(bar);
                }
            }

            return list;
        }

        /// <summary>
        /// Returns information about user settings and permitted exchanges
        /// </summary>
        /// <returns>BarChartWebServicesUserSettings</returns>
        private BarChartWebServicesUserSettings GetUserSettings()
        {
            // The login response is XML. Any status other than "valid" makes this method return
            // null settings.
            var xml = GetXmlFromUrl(string.Format(ServiceLogin, Uri.EscapeDataString(user ?? string.Empty), Uri.EscapeDataString(password ?? string.Empty)));

            if (xml.Element("instruments").Attribute("status").Value != "valid")
                return null;

            // Permitted exchanges come as one comma-separated attribute. An empty attribute splits
            // into a single empty string, which the check below treats as no exchanges.
            var exchanges = new List<string>(xml.Element("instruments").Element("httpauth").Attribute("exchange").Value.Split(','));

            // Takes the first server entry of each type. Trailing slashes are trimmed from the
            // history URL only, because the history templates add their own "/".
            var streamServer = xml.Element("serverlist").Elements("server").FirstOrDefault(x => x.Attribute("type")?.Value == "prices").Attribute("url").Value;
            var historyServer = xml.Element("serverlist").Elements("server").FirstOrDefault(x => x.Attribute("type")?.Value == "historical").Attribute("url").Value?.TrimEnd('/');

            var maxSymbols = int.Parse(xml.Element("instruments").Element("flags").Attribute("history_symbolmax").Value);

            // When the login reports no exchanges, a fixed default list is used instead.
            if (exchanges.Count == 0 || (exchanges.Count == 1 && string.IsNullOrEmpty(exchanges[0])))
            {
                exchanges.Clear();
                exchanges.Add("CBOE");
                exchanges.Add("CBOT");
                exchanges.Add("CBOTTRADITIONAL");
                exchanges.Add("COMEX");
                exchanges.Add("GLOBEX");
                exchanges.Add("ICE");
                exchanges.Add("ICUS");
                exchanges.Add("IPE");
                exchanges.Add("MEFF");
                exchanges.Add("NASDAQQM");
                exchanges.Add("NIKKEI");
                exchanges.Add("LIFFE");
                exchanges.Add("LINE");
                exchanges.Add("MATIF");
                exchanges.Add("MGEX");
                exchanges.Add("NYBOT");
                exchanges.Add("NYMEX");
                exchanges.Add("PSE");
                exchanges.Add("LIFFE");
                exchanges.Add("COMEXFLOORTRADITIONAL");
                exchanges.Add("USEQUITIES");
            }

            return new BarChartWebServicesUserSettings()
            {
                AllowedExchanges = exchanges,
                PrimaryStreamServerURL = streamServer,
                PrimaryHistoryServerURL = historyServer,
                MaxSymbols = maxSymbols
            };
        }

        /// <summary>
        /// Sends a synchronous GET with a new HttpClient for each call. A non-success status throws
        /// with the reason phrase, or with the status code when there is no phrase. The body is
        /// read as UTF-8 and loaded as an XML element.
        /// </summary>
        private static XElement GetXmlFromUrl(string url)
        {
            var cancel_tok = CancellationToken.None;
            using var client = new HttpClient();
            var response = client.Send(new HttpRequestMessage(HttpMethod.Get, url), cancel_tok);
            cancel_tok.ThrowIfCancellationRequested();
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
            }
            using var stream_response = new StreamReader(response.Content.ReadAsStream(), Encoding.UTF8);
            var rs = XElement.Load(stream_response);
            stream_response.Close();
            return rs;
        }
        /// <summary>
        /// Same request handling as GetXmlFromUrl, but returns the body split by ReadLine. Both LF
        /// and CRLF endings work and the terminators are dropped, and an empty body gives an empty
        /// array.
        /// </summary>
        private static string[] SendRequest(string request)
        {
            var cancel_tok = CancellationToken.None;
            using var client = new HttpClient();
            var response = client.Send(new HttpRequestMessage(HttpMethod.Get, request), cancel_tok);
            cancel_tok.ThrowIfCancellationRequested();
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
            }
            List<string> lines = new List<string>();
            using (var stream_response = new StreamReader(response.Content.ReadAsStream(), Encoding.UTF8))
            {
                while (!stream_response.EndOfStream)
                {
                    lines.Add(stream_response.ReadLine());
                }
                stream_response.Close();
            }
            return lines.ToArray();
        }
        /// <summary>
        /// Parses the whole body as one JSON object; a body whose root is an array, or that is not
        /// valid JSON, throws.
        /// </summary>
        private static JObject GetJson(string request)
        {
            var cancel_tok = CancellationToken.None;
            using var client = new HttpClient();
            var response = client.Send(new HttpRequestMessage(HttpMethod.Get, request), cancel_tok);
            cancel_tok.ThrowIfCancellationRequested();
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
            }
            JObject rs = null;
            using (var stream_response = new StreamReader(response.Content.ReadAsStream(), Encoding.UTF8))
            {
                rs = JObject.Parse(new StringBuilder(stream_response.ReadToEnd()).ToString());
                stream_response.Close();
            }
            return rs;
        }

        /// <summary>
        /// The symbol attribute must be present. An empty symbol returns null so that callers skip
        /// the element.
        /// </summary>
        private static BarchartWebServicesInstrument CreateInstrumentFromNode(XElement element)
        {
            var symbol = element.Attribute("symbol").Value;
            if (string.IsNullOrEmpty(symbol))
            {
                return null;
            }

            // Expiration stays DateTime.MinValue when the attribute is missing or is not in
            // yyyyMMdd form.
            var expiration = DateTime.MinValue;
            if (element.Attribute("symbol_expire") != null &&
                DateTime.TryParseExact(element.Attribute("symbol_expire").Value, "yyyyMMdd", EnglishFormatProvider, DateTimeStyles.None, out expiration))
            {
                DateTime.SpecifyKind(expiration, DateTimeKind.Utc);
            }

            string underlying_name = null;
            if (element.Attribute("underlier_ddf") != null && element.Attribute("expiration_code") != null)
            {
                // The underlier name is the symbol with two trailing parts removed, and only the
                // lengths of expiration_code and underlier_ddf are used. For example, a
                // 7-character symbol with a 2-character code and a 1-character underlier_ddf keeps
                // its first 4 characters.
                underlying_name = symbol.Remove(symbol.Length - element.Attribute("expiration_code").Value.Length);
                underlying_name = underlying_name.Remove(underlying_name.Length - element.Attribute("underlier_ddf").Value.Length);
            }

            string underlier_id = null;
            if (element.Attribute("underlier_id") != null)
            {
                underlier_id = element.Attribute("underlier_id").Value;
            }

            var guid = element.Attribute("guid").Value;

            // Strike stays NaN for anything that is not treated as an option below.
            var strike = double.NaN;
            try
            {
                var cfi = element.Attribute("symbol_cfi").Value;
                // Only CFI codes starting with oc or op, in any case, count as options. For these,
                // the strike is the currency_code text after the first '|' with trailing C or P
                // letters trimmed, so "X|105.5C" gives 105.5, and the GUID becomes the symbol.
                if (cfi.ToLower().StartsWith("oc") || cfi.ToLower().StartsWith("op"))
                {
                    var currencyCode = element.Attribute("currency_code").Value;
                    if (!string.IsNullOrEmpty(currencyCode) && currencyCode.Contains('|'))
                    {
                        strike = double.Parse(currencyCode[(currencyCode.IndexOf('|')+1)..].TrimEnd('C', 'P'), EnglishFormatProvider);
                    }

                    guid = element.Attribute("symbol").Value;
                }
            }
            catch (Exception ex)
            {
                // A missing attribute or unparsable strike here is only logged, leaving strike and
                // guid as they were when the failure happened.
                Core.Instance.Loggers.Log(ex);
            }

            // The tick size is the fraction from GetTickSize times the integer denominator, and
            // the tick cost is that size times dollars_per_point. For example, code "4" with
            // denominator 1 gives 0.03125, and at 50 per point a tick costs 1.5625.
            var multiplier = GetTickSize(element.Attribute("ticksize_multiplier").Value) * int.Parse(element.Attribute("ticksize_denominator").Value);
            var tick_cost = multiplier * double.Parse(element.Attribute("dollars_per_point").Value, EnglishFormatProvider);
            
            return new BarchartWebServicesInstrument()
            {
                GUID = guid,
                Name = symbol,
                Description = element.Attribute("description").Value,
                Symbol_cfi = element.Attribute("symbol_cfi").Value,
                Symbol_expire = expiration,
                UnderlierName = underlying_name,
                UnderlierID = underlier_id,
                TickSize = multiplier,
                TickCost = tick_cost,
                TimeZone = GetTimeZone(element.Attribute("timezone_name").Value),
                Exchange_description = element.Attribute("exchange_description").Value,
                Exchange_ddf = element.Attribute("exchange_ddf").Value,
                Exchange_channel = element.Attribute("exchange_channel").Value,
                Strike = strike
            };
        }

        /// <summary>
        /// Maps a one-character code to a fraction. Codes 2 to 7 halve from 1/8 down to 1/256, code
        /// 8 gives 1, and codes 9 to F give powers of ten from 0.1 down to 0.0000001. Any other
        /// code gives 1.
        /// </summary>
        private static double GetTickSize(string s)
        {
            switch (s)
            {
                case "2": return 0.125;
                case "3": return 0.0625;
                case "4": return 0.03125;
                case "5": return 0.015625;
                case "6": return 0.0078125;
                case "7": return 0.00390625;
                case "8": return 1;
                case "9": return 0.1;
                case "A": return 0.01;
                case "B": return 0.001;
                case "C": return 0.0001;
                case "D": return 0.00001;
                case "E": return 0.000001;
                case "F": return 0.0000001;
            }

            return 1;
        }

        /// <summary>
        /// Resolves a timezone_name through the static cache. Only EasternTime and CentralTime are
        /// mapped, and any other name gets the Eastern zone. If the system id is not found, the
        /// shared Eastern fallback is used. The result is cached under the original name, so each
        /// name is looked up once.
        /// </summary>
        private static TimeZone GetTimeZone(string timezone)
        {
            if (TimeZones.TryGetValue(timezone, out var timeZone))
                return timeZone;

            string code = timezone switch
            {
                "EasternTime" => "Eastern Standard Time",
                "CentralTime" => "Central Standard Time",
                _ => "Eastern Standard Time",
            };

            try
            {
                timeZone = new TimeZone(TimeZoneType.Ofset, TimeZoneInfo.FindSystemTimeZoneById(code));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                timeZone = TimeZoneEastern;
            }

            TimeZones[timezone] = timeZone;
            return timeZone;
        }
        #endregion
    }
}
