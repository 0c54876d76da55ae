/*
 * Keeps a local folder of zipped instrument CSV files in step with a remote update server and
 * loads them into memory. Connect sets up a folder per connection. SyncFilesCache then takes the
 * first host from FindNearestHost that returns a file listing and widens the allowed names using a
 * YAML list of corrections. It deletes cached files that the filtered listing does not contain and
 * downloads new or changed ones in parallel. LoadFilesToMemory parses every file left in the
 * folder into SymbolSearchInfoFtp records and replaces the in-memory array. The static maps give
 * display names and acronyms for exchange codes.
 */
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.IO.Compression;
using System.Net.Http.Json;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using QUAREVIAVendor;
using CsvHelper.Configuration;
using CsvHelper;
using YamlDotNet.Serialization;
using YamlDotNet.Serialization.NamingConventions;

namespace QUAREVIAVendor
{
    internal sealed partial class SymbolSearchFtpFileWrapper
    {
        private const string FILE_PREFIX = "MDXME";
        /// <summary>
        /// Used as a key in both FtpFilesFriendlyNamesMap and AcronymMap, so this entry is keyed
        /// the same way in both maps.
        /// </summary>
        public const string JAPAN_EXCHANGE_ID = "XJPX";
        /// <summary>
        /// Maps each exchange code to a display name. The "_" key covers instruments without a code
        /// and matches the "_" that SymbolSearchInfoFtp.ExchangeName returns when OperatingMIC is
        /// blank. The table is wrapped read-only, so callers cannot change it.
        /// </summary>
        public static readonly IReadOnlyDictionary<string, string> FtpFilesFriendlyNamesMap =
            new ReadOnlyDictionary<string, string>(new Dictionary<string, string>()
            {
                {"XA1X", "A1"},
                {"XLIT", "Ab Nasdaq Vilnius"},
                {"NEXX", "Aquis Stock Exchange"},
                {"APEX", "Asia Pacific Exchange"},
                {"XASX", "Asx - All Markets"},
                {"BGCF", "Bgc Financial Inc"},
                {"BTNL", "Bitnomial"},
                {"BMEX", "Bme - Bolsas Y Mercados Espanoles"},
                {"XBMF", "Bolsa De Mercadorias E Futuros"},
                {"XIST", "Borsa Istanbul"},
                {"XMIL", "Borsa Italiana S.p.a."},
                {"BRDE", "Brd - Groupe Societe Generale S.a."},
                {"BTEC", "Brokertec Americas Llc"},
                {"XBUD", "Budapest Stock Exchange"},
                {"XKLS", "Bursa Malaysia"},
                {"ERIS", "Cboe Digital Exchange"},
                {"BCXE", "Cboe Europe Equities"},
                {"CCXE", "Cboe Europe Equities - European Equities (nl)"},
                {"CCRM", "Cboe Europe Regulated Markets (nl)"},
                {"XCBO", "Cboe Global Markets Inc."},
                {"XCBT", "Chicago Board Of Trade"},
                {"XCME", "Chicago Mercantile Exchange"},
                {"CCFX", "China Financial Futures Exchange"},
                {"FREX", "Coinbase Derivatives"},
                {"_", "Commodities without Market Identifier Code"},
                {"XDCE", "Dalian Commodity Exchange"},
                {"XFRA", "Deutsche Boerse Ag"},
                {"DGCX", "Dubai Gold And Commodities Exchange Dmcc"},
                {"EBSX", "Ebs Mtf"},
                {"XEUR", "Eurex Deutschland"},
                {"XAMS", "Euronext - Euronext Amsterdam"},
                {"XBRU", "Euronext - Euronext Brussels"},
                {"XLIS", "Euronext - Euronext Lisbon"},
                {"XPAR", "Euronext - Euronext Paris"},
                {"XLIF", "Euronext Liffe"},
                {"XEEE", "European Energy Exchange"},
                {"XFEX", "Fex Global"},
                {"DUMX", "Gulf Mercantile Exchange"},
                {"HSTC", "Hanoi Stock Exchange"},
                {"XHKF", "Hong Kong Futures Exchange Ltd."},
                {"ICAP", "Icap Europe"},
                {"NDEX", "Ice Endex Futures"},
                {"IFAD", "Ice Futures Abu Dhabi"},
                {"IFEU", "Ice Futures Europe"},
                {"IFSG", "Ice Futures Singapore"},
                {"IFUS", "Ice Futures U.s."},
                {"XIMX", "Imx Health - Futures"},
                {"XWCE", "Intercontinental Exchange - Ice Futures Canada"},
                {"IEXG", "Investors Exchange"},
                {"XDUB", "Irish Stock Exchange - All Market"},
                {JAPAN_EXCHANGE_ID, "Japan Exchange Group"},
                {"XJSE", "Johannesburg Stock Exchange"},
                {"XKRX", "Korea Exchange (stock Market)"},
                {"LQED", "Liquidityedge"},
                {"XLME", "London Metal Exchange"},
                {"XLON", "London Stock Exchange"},
                {"XMGE", "Miax Futures Exchange"},
                {"MISX", "Moscow Exchange - All Markets"},
                {"XNAS", "Nasdaq - All Markets"},
                {"XCSE", "Nasdaq Copenhagen A/s"},
                {"XHEL", "Nasdaq Helsinki Ltd"},
                {"XICE", "Nasdaq Iceland Hf."},
                {"ESPD", "Nasdaq Omx Espeed"},
                {"NORX", "Nasdaq Oslo Asa"},
                {"XRIS", "Nasdaq Riga As"},
                {"XSTO", "Nasdaq Stockholm Ab"},
                {"XTAL", "Nasdaq Tallinn As"},
                {"XNSE", "National Stock Exchange Of India"},
                {"XNYM", "New York Mercantile Exchange"},
                {"XNYS", "New York Stock Exchange"},
                {"NODX", "Nodal Exchange"},
                {"BILT", "Off-exchange Transactions - Listed And Unlisted Instruments"},
                {"XOSL", "Oslo Bors"},
                {"XPRA", "Prague Stock Exchange"},
                {"XSGE", "Shanghai Futures Exchange"},
                {"XSES", "Singapore Exchange"},
                {"XSWX", "Six Swiss Exchange"},
                {"SMFE", "Small Exchange"},
                {"XSAT", "Spotlight Stock Market Ab"},
                {"SPDK", "Spotlight Stock Market Denmark"},
                {"SPNO", "Spotlight Stock Market Norway"},
                {"STOX", "Stoxx Limited"},
                {"XTAF", "Taiwan Futures Exchange"},
                {"XTAI", "Taiwan Stock Exchange"},
                {"TFEX", "Thailand Futures Exchange"},
                {"XMOD", "The Montreal Exchange / Bourse De Montreal"},
                {"XTKT", "Tokyo Commodity Exchange"},
                {"XTFF", "Tokyo Financial Exchange"},
                {"XTSE", "Toronto Stock Exchange"},
                {"XTSX", "Tsx Venture Exchange"},
                {"XTUP", "Tullett Prebon Plc"},
                {"UKEX", "Ukrainian Exchange"},
                {"XWAR", "Warsaw Stock Exchange/equities/main Market"},
                {"XWBO", "Wiener Boerse Ag"},
                {"XETR", "Xetra"},
                {"XZCE", "Zhengzhou Commodity Exchange"},
            });

        /// <summary>
        /// The default set of exchange codes, held in a HashSet, so it has no duplicates and no
        /// fixed order.
        /// </summary>
        public static readonly IEnumerable<string> DefaultFiles = new HashSet<string>()
        {
            "XCME",
            "XCBT",
            "XNYM",
            "XEUR"
        };

        /// <summary>
        /// Short labels per exchange code. Not every code in FtpFilesFriendlyNamesMap has an entry
        /// here, so lookups can miss. The values are not unique, because two codes map to the same
        /// label, so the map cannot be reversed into a lookup by label.
        /// </summary>
        public static readonly IReadOnlyDictionary<string, string> AcronymMap = new Dictionary<string, string>()
        {
            { "APEX", "APEX" },
            { "BCXE", "CBOE  EUROPE" },
            { "BMEX", "BME" },
            { "CCRM", "CBOE EU RM" },
            { "CCXE", "CBOE EUROPE B.V." },
            { "DGCX", "DGCX" },
            { "DUMX", "GME" },
            { "EBSX", "EBS" },
            { "ESPD", "ESPEED" },
            { "FREX", "CDE" },
            { "HSTC", "HNX" },
            { "IEXG", "IEX" },
            { "MISX", "MOEX" },
            { "NDEX", "ICE ENDEX RM" },
            { "TFEX", "TFEX" },
            { "XASX", "ASX" },
            { "XCBO", "CBOE" },
            { "XCBT", "CBOT" },
            { "XCME", "CME" },
            { "XDCE", "DCE" },
            { "XDUB", "ISE" },
            { "XEEE", "EEX" },
            { "XETR", "XETRA" },
            { "XFEX", "FEX" },
            { "XHKF", "HKFE" },
            { "XICE", "ICEX" },
            { JAPAN_EXCHANGE_ID, "JPX" },
            { "XJSE", "JSE" },
            { "XKRX", "KRX SM" },
            { "XLME", "LME" },
            { "XLON", "LSE" },
            { "XMGE", "MGEX" },
            { "XMOD", "CDE" },
            { "XNAS", "NASDAQ" },
            { "XNSE", "NSE" },
            { "XNYM", "NYMEX" },
            { "XNYS", "NYSE" },
            { "XPRA", "PSE" },
            { "XSES", "SGX" },
            { "XSGE", "SHFE" },
            { "XSWX", "SIX" },
            { "XTAF", "TAIFEX" },
            { "XTAI", "TWSE" },
            { "XTFF", "TFX" },
            { "XTKT", "TOCOM" },
            { "XTSE", "TSX" },
            { "XTSX", "TSX-V" },
            { "XWAR", "WSE" },
            { "XZCE", "ZCE" },
            { "_", "Commodities without MIC" }
        };

        /// <summary>
        /// Records from the last finished load. It is null until LoadFilesToMemory reaches its
        /// assignment, and each load replaces it as a whole instead of merging into it.
        /// </summary>
        private SymbolSearchInfoFtp[] instrumentInfoCache;

        /// <summary>
        /// Set by Connect and read by both the sync and load steps, so Connect must run before
        /// either of them.
        /// </summary>
        private string cacheSymbolsDirectoryPath;

        /// <summary>
        /// Hands out the cached array itself, which is null before the first load finishes.
        /// </summary>
        public IEnumerable<SymbolSearchInfoFtp> SymbolSearchInfos => this.instrumentInfoCache;

        /// <summary>
        /// Runs the two phases in order: sync the cache folder with the server, then parse it. If
        /// cancellation is seen after the sync, loading is skipped and the previous records stay in
        /// place.
        /// </summary>
        public void Connect(
            System.Collections.Generic.IEnumerable<string> symbolFilesNames,
            string connectionId,
            IProgress<string> connectingProgress,
            CancellationToken cancellationToken)
        {
            // Each connection id gets its own folder under the shared temp path, so connections
            // with different file selections do not delete each other's files during sync.
            this.cacheSymbolsDirectoryPath = System.IO.Path.Combine(
                TradingPlatform.BusinessLayer.Utils.Const.TEMP_PATH,
                "QUAREVIA",
                connectionId,
                "Symbols");
            // Turns exchange codes into server file base names by stripping every underscore and
            // adding the prefix, so "XCME" becomes "MDXME_XCME" and "_" becomes "MDXME_". The
            // query stays lazy and is evaluated again on each Contains check unless the
            // corrections step replaces it with a list.
            var symbolFiles = symbolFilesNames.Select(f => "MDXME_" + f.Replace("_", string.Empty));
            if (connectingProgress != null)
                connectingProgress.Report("Downloading symbols files");

            this.SyncFilesCache(symbolFiles, connectingProgress, cancellationToken);
            if (cancellationToken.IsCancellationRequested)
                return;

            if (connectingProgress != null)
                connectingProgress.Report("Processing symbols files");

            this.LoadFilesToMemory(connectingProgress, cancellationToken);
        }

        /// <summary>
        /// Makes the cache folder match the server's allowed zip files. It lists the folder, finds
        /// a working host, widens the allowed names with corrections, deletes extra local files,
        /// then downloads missing or changed ones. Cancellation is checked between stages, so a
        /// cancelled sync can leave the folder partly updated.
        /// </summary>
        private void SyncFilesCache(IEnumerable<string> allowedFiles, IProgress<string> connectingProgress, CancellationToken cancellationToken)
        {
            var cacheDirPath = this.cacheSymbolsDirectoryPath;
            if (!System.IO.Directory.Exists(cacheDirPath))
                System.IO.Directory.CreateDirectory(cacheDirPath);

            var cacheDirInfo = new System.IO.DirectoryInfo(cacheDirPath);
            // Indexed by file name so the download filter can compare size and write time for each
            // server file.
            var cachedFiles = cacheDirInfo
                .GetFiles("*.*")
                .ToDictionary(x => x.Name, x => x);
            if (cancellationToken.IsCancellationRequested)
                return;

            var serverFilesList = Array.Empty<ServerFileInfoItem>();

            var urlToDownloadFiles = string.Empty;
            // Hosts come in order of ping time, fastest first, and each one is tried until one of
            // them returns a JSON listing that can be read.
            var allHosts = FindNearestHost();
            using var httpClient = new System.Net.Http.HttpClient();
            foreach (var host in allHosts)
            {
                try
                {
                    // Blocks on the async call; the listing is read as a JSON array of
                    // ServerFileInfoItem entries.
                    using var response = httpClient.GetAsync($"{host}/misc/quarevia/symbols_v2/", cancellationToken).Result;
                    serverFilesList = response.Content.ReadFromJsonAsync<ServerFileInfoItem[]>(cancellationToken).Result;
                    // If every host fails, no host is chosen and the sync stops below, so the
                    // cached files are kept as they are.
                    urlToDownloadFiles = host;
                    break;
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }

            }
            if (cancellationToken.IsCancellationRequested || string.IsNullOrEmpty(urlToDownloadFiles))
                return;

            // Corrections are optional: if the YAML cannot be fetched or parsed, the error is
            // logged and the original allowed names are used unchanged.
            try
            {
                using var response = httpClient.GetAsync($"{urlToDownloadFiles}/misc/quarevia/allowedSymbolsFilesCorrection.yaml", cancellationToken).Result;
                using var responseContentStream = response.Content.ReadAsStream(cancellationToken);
                using var streamReader = new StreamReader(responseContentStream);

                var correctionsContainer =
                    new YamlDotNet.Serialization.DeserializerBuilder()
                    .WithNamingConvention(YamlDotNet.Serialization.NamingConventions.CamelCaseNamingConvention.Instance)
                    .Build()
                    .Deserialize<AllowedSymbolsFilesCorrection>(streamReader);

                var correctedFiles = allowedFiles.ToList();
                foreach (var correction in correctionsContainer.Items)
                {
                    // A correction applies when any of its old names was requested. Its new names
                    // are added on top, so the old names stay allowed too. For example, requesting
                    // A with a correction from [A] to [B] allows both A and B.
                    if (correction.OldItems.Any(x => allowedFiles.Contains(x)))
                        correctedFiles.AddRange(correction.NewItems);
                }
                allowedFiles = correctedFiles;
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
            }

            // Keeps only entries of type file with a .zip extension whose base name is allowed and
            // that do not start with "DEAD". For example, "MDXME_XCME.zip" passes when
            // "MDXME_XCME" is allowed. This filtered list drives both deletion and download.
            serverFilesList = serverFilesList
                .Where(x => x.Type == "file" && !x.Name.StartsWith("DEAD") && System.IO.Path.GetExtension(x.Name) == ".zip" && allowedFiles.Contains(System.IO.Path.GetFileNameWithoutExtension((x.Name))))
                .ToArray();
            if (cancellationToken.IsCancellationRequested)
                return;

            // Delete obsolete files
            var ftpFilesNames = serverFilesList
                .Select(x => x.Name)
                .ToArray();
            // Removes every cached file missing from the filtered list, including non-zip files
            // and files for exchanges no longer selected. ToArray fixes the set before any delete.
            // A failed delete is only logged, and the file stays behind, where the load step will
            // still parse it.
            foreach (var file in cachedFiles.Values.Where(x => !ftpFilesNames.Contains(x.Name)).ToArray())
                try
                {
                    System.IO.File.Delete(file.FullName);
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
            if (cancellationToken.IsCancellationRequested)
                return;

            // Download and refresh files
            var serverFilesListToDownload = serverFilesList
                .Where(x =>
                {
                    // A cached file with the same name and size is downloaded again only when the
                    // server copy is more than 20 hours newer than the local write time. A server
                    // time 30 hours later triggers a download; 5 hours later does not. Files that
                    // are not cached, or whose size differs, are always downloaded.
                    if (cachedFiles.TryGetValue(x.Name, out var cachedFile) && x.Size == cachedFile.Length)
                        return x.ModificationTime - cachedFile.LastWriteTimeUtc > TimeSpan.FromHours(20); // Download new files that consist one lasted resync file

                    return true;
                });

            var counter = 0;
            // Runs up to 10 downloads at once over the one HttpClient. The token is not part of
            // these options, so each iteration checks cancellation itself.
            Parallel.ForEach(serverFilesListToDownload, new ParallelOptions() { MaxDegreeOfParallelism = 10 }, ftpFile =>
            {
                try
                {
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    var filePath = System.IO.Path.Combine(cacheDirPath, ftpFile.Name);
                    // The old copy is removed before fetching, so a failed download leaves no file
                    // instead of a stale one, and the next sync treats it as missing.
                    if (System.IO.File.Exists(filePath))
                        System.IO.File.Delete(filePath);

                    var data = httpClient.GetByteArrayAsync($"{urlToDownloadFiles}/misc/quarevia/symbols_v2/{ftpFile.Name}", cancellationToken).Result;
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    // Reached only after the whole body has arrived and no cancellation was
                    // requested.
                    System.IO.File.WriteAllBytes(filePath, data);
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
                // Progress is reported for failed and skipped iterations too. Interlocked keeps
                // the shared counter correct across threads.
                if (connectingProgress != null)
                    connectingProgress.Report($"Downloading symbols files {Interlocked.Increment(ref counter)}/{serverFilesList.Length}");
            });
        }

        /// <summary>
        /// Parses every file in the cache folder in parallel into one bag, then swaps the bag into
        /// instrumentInfoCache. Corrupted archives are deleted so that the next Connect downloads
        /// them again. Their names are reported by an exception that is thrown only after the cache
        /// has been updated.
        /// </summary>
        private void LoadFilesToMemory(IProgress<string> connectingProgress, CancellationToken cancellationToken)
        {
            var cacheDirPath = this.cacheSymbolsDirectoryPath;
            var cachedFiles = System.IO.Directory.GetFiles(cacheDirPath).Select(x => System.IO.Path.GetFileName(x)).ToArray();

            var instrumentsBag = new System.Collections.Concurrent.ConcurrentBag<SymbolSearchInfoFtp>();

            var counter = 0;
            var errorFiles = new List<string>();

            // Because the token is in the options, cancellation makes Parallel.ForEach throw
            // OperationCanceledException, so the assignment below is skipped and the previous
            // records remain.
            System.Threading.Tasks.Parallel.ForEach(cachedFiles, new System.Threading.Tasks.ParallelOptions
            {
                CancellationToken = cancellationToken
            }, @file =>
            {
                try
                {
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    using var targetArchiveStream = new System.IO.FileStream(System.IO.Path.Combine(cacheDirPath, file), System.IO.FileMode.Open);

                    using var zipArchive = new System.IO.Compression.ZipArchive(targetArchiveStream, System.IO.Compression.ZipArchiveMode.Read, true);

                    // Only the first entry with a .csv extension is parsed; any other entries in
                    // the archive are ignored.
                    var zipArchiveEntry = zipArchive.Entries.FirstOrDefault(e => System.IO.Path.GetExtension(e.Name) == ".csv");
                    if (zipArchiveEntry is null)
                        throw new Exception("No any csv files at archive");

                    using var csvStream = zipArchiveEntry.Open();
                    using var streamReader = new StreamReader(csvStream, System.Text.Encoding.UTF8);
                    // Invariant culture makes numbers and dates parse the same on every machine.
                    // Columns are matched to properties through the Name attributes on
                    // SymbolSearchInfoFtp.
                    using var csvReader = new CsvHelper.CsvReader(streamReader, new CsvHelper.Configuration.CsvConfiguration(System.Globalization.CultureInfo.InvariantCulture)
                    {
                        Encoding = System.Text.Encoding.UTF8,
                    });

                    // GetRecords yields rows lazily, so the archive and readers must stay open
                    // until the loop ends, which the using declarations above ensure.
                    foreach (var record in csvReader.GetRecords<SymbolSearchInfoFtp>())
                    {
                        instrumentsBag.Add(record);
                    }
                }
                catch (System.IO.InvalidDataException ex)
                {
                    // It is a corrupted file, might happen when some connection issue happens while system is loading file into memory
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                    // errorFiles is a plain List shared by all threads, so each write to it is
                    // locked.
                    lock (errorFiles)
                        errorFiles.Add(@file);

                    try
                    {
                        System.IO.File.Delete(System.IO.Path.Combine(cacheDirPath, @file));
                    }
                    catch (Exception deletionException)
                    {
                        TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(deletionException);
                    }
                }
                catch (Exception ex)
                {
                    // Other failures, such as an archive with no csv entry, are only logged. The
                    // file stays in the folder and is not named in the final error.
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }

                if (connectingProgress != null)
                    connectingProgress.Report($"Processing symbols files {Interlocked.Increment(ref counter)}/{cachedFiles.Length}");
            });

            // ConcurrentBag keeps no order, so the order of records differs from the order of
            // files and can change between loads.
            this.instrumentInfoCache = instrumentsBag.ToArray();

            // Interning is only needed while rows are parsed. The records already hold their
            // shared strings, so clearing the table does not change them.
            SymbolSearchInfoFtp.ReleaseSharedFieldValues();

            // Thrown after the cache swap, so records from the good files are kept even when this
            // error reaches the caller.
            if (errorFiles.Any())
                throw new Exception($"Can not read symbols from {string.Join(", ", errorFiles)}");
        }

        /// <summary>
        /// Finds the most fastest updates host.
        /// </summary>
        /// <returns>The most fastest updates host.</returns>
        private static IEnumerable<string> FindNearestHost()
        {
            var updatesHost = new UriBuilder(UpdatesHostUrl);
            // The base host and three mirror subdomains are the candidates. All four are returned;
            // ping only decides their order.
            var allHosts = new[]
            {
                updatesHost.Host,
                $"mirror1.{updatesHost.Host}",
                $"mirror2.{updatesHost.Host}",
                $"mirror3.{updatesHost.Host}",
            };

            var roundtripTimes = new Dictionary<string, long>();
            var ping = new System.Net.NetworkInformation.Ping();

            foreach (var host in allHosts)
            {
                // Each host starts at long.MaxValue, so a failed ping, or one that runs past the
                // 1000 ms timeout, sorts that host last without dropping it.
                roundtripTimes[host] = long.MaxValue;

                try
                {
                    var pingReply = ping.Send(host, 1000);

                    if (pingReply.Status == System.Net.NetworkInformation.IPStatus.Success)
                        roundtripTimes[host] = pingReply.RoundtripTime;
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
            }

            // OrderBy is stable, so hosts with equal times keep their array order. The Select is
            // lazy and rewrites the one shared UriBuilder at each step. This works because each
            // URL becomes a string before the next host is set.
            return roundtripTimes
                .OrderBy(x => x.Value)
                .Select(x =>
                {
                    updatesHost.Host = x.Key;
                    return updatesHost.ToString();
                });
        }
    }
}
