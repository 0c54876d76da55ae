/*
 * Loads instrument profiles from a local file, refreshed over HTTP when it is missing or more than
 * a day old, and builds lookup tables from them. Load downloads the file if needed and parses it
 * with the profile reader. It then indexes every profile by symbol, groups options into series by
 * underlying symbol, and collects distinct currencies into Assets and exchanges into Exchanges.
 * Load only adds to and overwrites the dictionaries, so Clear is needed to empty them between
 * loads. Cancellation or any exception makes Load return false, and exceptions are logged.
 */
using com.dxfeed.api;
using com.dxfeed.ipf;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using DxFeedVendor.Utils;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.API
{
    internal class InstrumentProfileManager
    {
        public const string NASDAQ_OMX_XNAS = "XNAS";
        public const string COMPOSITE_STOCKS = "Composite";
        public const string CBOE_EDGX = "EDGX";

        private readonly string vendorDirectory;
        private readonly string ipfHost;
        private readonly InstrumentProfileReader reader;

        public List<string> Assets { get; private set; }
        public List<string> Exchanges { get; private set; }
        public IDictionary<string, InstrumentProfile> InstrumentProfilesById { get; private set; }
        public IDictionary<string, DxFeedOptionSeriesCollection> OptionsByUnderlyier { get; private set; }

        /// <summary>
        /// Runs once, before the first instance is created or any static member is used.
        /// </summary>
        static InstrumentProfileManager()
        {
            Tools.AddTls11PlusSupport();
        }

        public InstrumentProfileManager(string vendorDir, string ipfHost)
        {
            this.vendorDirectory = vendorDir;
            this.ipfHost = ipfHost;
            this.reader = new InstrumentProfileReader();

            this.InstrumentProfilesById = new Dictionary<string, InstrumentProfile>();
            this.OptionsByUnderlyier = new Dictionary<string, DxFeedOptionSeriesCollection>();
            this.Exchanges = [];
            this.Assets = [];
        }

        /// <summary>
        /// Returns true when loading finished without cancellation, including when no file exists
        /// and nothing is loaded.
        /// </summary>
        internal bool Load(string user, string password, string fileName, CancellationToken token)
        {
            IList<InstrumentProfile> instruments = new List<InstrumentProfile>();
            var dxFeedPath = Path.Combine(this.vendorDirectory, fileName);
            var chacheFilePath = dxFeedPath + ".cache";

            try
            {
                // A download is needed when the file is absent or its last write, converted to
                // UTC, is more than 24 hours before the platform's current UTC time. Example: a
                // file written 25 hours ago is fetched again; a file written 23 hours ago is
                // reused.
                var needUpdateLocalFile = File.Exists(dxFeedPath)
                    ? File.Exists(dxFeedPath) && (Core.Instance.TimeUtils.DateTimeUtcNow - File.GetLastWriteTime(dxFeedPath).ToUniversalTime()).TotalHours > 24
                    : true;

                if (needUpdateLocalFile)
                {
                    using (var client = new HttpClient())
                    {
                        // The request uses HTTP Basic authentication built from user:password
                        // encoded as UTF-8 and then Base64, plus an X-Live: no header.
                        var request = new HttpRequestMessage(HttpMethod.Get, this.ipfHost);
                        request.Headers.Add("X-Live", "no");
                        request.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password)));

                        // Send and .Result block the calling thread; a cancellation during the
                        // request surfaces as an exception, which the catch turns into false.
                        var response = client.Send(request, token);
                        byte[] bytes = response.Content.ReadAsByteArrayAsync(token).Result;
                        // The body is written to a ".cache" file first and replaces the main file
                        // only on a success status and if not cancelled, so a failed or cancelled
                        // download leaves the previous file in place. Delete does nothing when the
                        // file is absent, so a first download also succeeds.
                        File.WriteAllBytes(chacheFilePath, bytes);

                        if (response.IsSuccessStatusCode && !token.IsCancellationRequested)
                        {
                            File.Delete(dxFeedPath);
                            File.Move(chacheFilePath, dxFeedPath);
                        }
                    }
                }

                // If the download failed and no earlier file exists, parsing is skipped and the
                // tables stay empty.
                if (File.Exists(dxFeedPath))
                {
                    using (var fileStream = new FileStream(dxFeedPath, FileMode.Open))
                    {
                        instruments = this.reader.Read(fileStream, dxFeedPath, token);
                    }
                }

                if (token.IsCancellationRequested)
                {
                    instruments.Clear();
                    return false;
                }

                var assets = new HashSet<string>();
                var exchanges = new HashSet<string>();

                for (var i = 0; i < instruments.Count; i++)
                {
                    // Cancellation is polled every 1000 profiles (at indexes 0, 1000, 2000 and so
                    // on). A break leaves the profiles indexed so far in place, and Assets and
                    // Exchanges are then set from the partial sets before Load returns false.
                    if (i % 1000 == 0)
                    {
                        if (token.IsCancellationRequested)
                            break;
                    }

                    var instrument = instruments[i];
                    // A later profile with the same symbol replaces an earlier one.
                    this.InstrumentProfilesById[instrument.GetSymbol()] = instrument;
                    if (instrument.GetSymbolType() == SymbolType.Option)
                    {
                        // Options with a blank underlying are indexed by symbol but left out of
                        // every series.
                        var underlyingSymbol = instrument.GetUnderlying();
                        if (!string.IsNullOrWhiteSpace(underlyingSymbol))
                        {
                            if (!this.OptionsByUnderlyier.ContainsKey(underlyingSymbol))
                                this.OptionsByUnderlyier[underlyingSymbol] = new DxFeedOptionSeriesCollection();

                            this.OptionsByUnderlyier[underlyingSymbol].AddOption(instrument);
                        }
                    }

                    // Both the base currency and the currency count as assets; blank values are
                    // skipped, and the sets drop duplicates.
                    var asset = instrument.GetBaseCurrency();
                    if (!string.IsNullOrWhiteSpace(asset) && !assets.Contains(asset))
                        assets.Add(asset);

                    asset = instrument.GetCurrency();
                    if (!string.IsNullOrWhiteSpace(asset) && !assets.Contains(asset))
                        assets.Add(asset);

                    var exchangesList = instrument.GetAvailableExchanges();
                    foreach (var exchange in exchangesList)
                    {
                        if (!exchanges.Contains(exchange))
                            exchanges.Add(exchange);
                    }
                }

                // The new lists replace, rather than extend, the lists from any earlier load.
                this.Exchanges = [.. exchanges];
                this.Assets = [.. assets];

                return !token.IsCancellationRequested;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, "DxFeed: Load symbols.");
                return false;
            }
            finally
            {
                // The local list is dropped on every exit; the dictionaries keep their own
                // references to the profiles.
                instruments.Clear();
                instruments = null;
            }
        }

        /// <summary>
        /// Empties each option series before dropping the series, then clears the other
        /// collections.
        /// </summary>
        internal void Clear()
        {
            this.Assets?.Clear();
            this.Exchanges?.Clear();

            this.InstrumentProfilesById.Clear();
            if (this.OptionsByUnderlyier != null)
            {
                foreach (var items in this.OptionsByUnderlyier.Values)
                {
                    items?.Clear();
                }
                this.OptionsByUnderlyier.Clear();
            }
        }
    }
}
