/*
 * Finds the remote files whose one-day span overlaps a requested interval and loads each one,
 * either from a local disk cache or by downloading it. Each file is Brotli-decompressed and parsed
 * as CSV by the subclass's ReadCsv. LoadDataFromFiles drives the flow: GetFilesToDownload filters
 * the endpoint listing that GetNodesInfo caches for an hour per endpoint. ProcessFile then runs
 * ProcessFileAction on the thread pool, and concurrent callers with the same key share one running
 * task. A downloaded stream is copied and saved to the local cache in the background while the
 * original is parsed.
 */
using CsvHelper;
using CsvHelper.Configuration;
using HistoryGateway.Client.Business.Http;
using HistoryGateway.Client.Models.Cache;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace ZalteVik.Misc
{
    internal abstract class FilesLoader<TData> : IDisposable
    {
        /// <summary>
        /// In-flight file tasks, keyed by path, interval ticks and reload flag, and guarded by
        /// tasksLocker. Entries are removed when their task finishes, so this removes duplicate
        /// concurrent work rather than caching results.
        /// </summary>
        private readonly Dictionary<string, Task<IEnumerable<TData>>> tasksCache;
        private readonly object tasksLocker;

        /// <summary>
        /// Endpoint listings with the time they were fetched. Entries are overwritten on refresh
        /// but never removed.
        /// </summary>
        private readonly ConcurrentDictionary<string, NodesInfoCacheItem> nodesInfoCache;

        private readonly TimeSpan invalidateNodesCachePeriod = TimeSpan.FromHours(1);
        /// <summary>
        /// Each remote file is taken to cover one day from its node DateTime. This span is used
        /// both for overlap filtering and in CalculateResultInterval.
        /// </summary>
        protected readonly TimeSpan FileDuration = TimeSpan.FromDays(1);

        private QCacheClient qCacheClient;
        private IFilesLocalCache filesLocalCache;

        protected FilesLoader(QCacheClient qCacheClient, IFilesLocalCache filesLocalCache)
        {
            this.qCacheClient = qCacheClient;
            this.filesLocalCache = filesLocalCache;

            this.tasksCache = new Dictionary<string, Task<IEnumerable<TData>>>();
            this.tasksLocker = new object();

            this.nodesInfoCache = new ConcurrentDictionary<string, NodesInfoCacheItem>();
        }

        /// <summary>
        /// Returns null when there is no listing, when no file overlaps, or on cancellation before
        /// or during the loop. Returns an empty list when files exist but none yields data. The out
        /// array holds the overlapping files even when cancellation makes the result null.
        /// </summary>
        protected IEnumerable<TData> LoadDataFromFiles(
            string endpoint, Interval<DateTime> interval, bool forceReload, CancellationToken cancellation, out QCacheNodeInfo[] filesToDownload)
        {
            filesToDownload = this.GetFilesToDownload(endpoint, interval, cancellation);
            if (filesToDownload == null || !filesToDownload.Any())
                return null;
            if (cancellation.IsCancellationRequested)
                return null;

            var result = new List<TData>();

            // Files are handled one after another in listing order, so their records are
            // concatenated in that order.
            foreach (var fileInfo in filesToDownload)
            {
                try
                {
                    if (cancellation.IsCancellationRequested)
                        return null;

                    var fileData = this.ProcessFile(endpoint, fileInfo, interval, forceReload, cancellation);
                    if (fileData != null)
                        result.AddRange(fileData);
                }
                catch (Exception ex)
                {
                    // A failure in one file is logged and skipped so the remaining files still
                    // load. An OperationCanceledException from the wait in ProcessFile is logged
                    // the same way, and the next iteration's cancellation check then returns null.
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return result;
        }

        private IEnumerable<TData> ProcessFile(
            string endpoint, QCacheNodeInfo fileInfo, Interval<DateTime> interval, bool forceReload, CancellationToken cancellation)
        {
            // Example: endpoint "hist" and node name "day1" give "hist\day1". This string is also
            // the key used by the local file cache.
            var filePath = endpoint + "\\" + fileInfo.Name;
            // Example key: "hist\day1|638000000000000000|638000864000000000|False". Any difference
            // in interval or reload flag starts a separate task for the same file.
            var taskKey = filePath + "|" + interval.From.Ticks + "|" + interval.To.Ticks + "|" + forceReload;
            Task<IEnumerable<TData>> resultantTask;

            // The shared task is given CancellationToken.None so that one caller's cancellation
            // cannot stop work that other callers are waiting for.
            lock (this.tasksLocker)
            {
                // Only callers with the same path, interval and forceReload share a task; each caller
                // waits on it with its own cancellation token.
                if (!this.tasksCache.TryGetValue(taskKey, out resultantTask))
                    this.tasksCache.Add(
                        taskKey, 
                        resultantTask = Task.Run(
                            () => this.ProcessFileAction(filePath, fileInfo, interval, forceReload, CancellationToken.None)));
            }

            // Every caller attaches its own continuation. The first one to run removes the key,
            // and later removals find nothing. Once the key is gone, a new request starts a fresh
            // task, because only running work is shared.
            var continuation = resultantTask.ContinueWith(
                t =>
                    {
                        lock (this.tasksLocker)
                        {
                            this.tasksCache.Remove(taskKey);
                        }
                    });

            // Blocks until the task ends or this caller's token is cancelled. On cancellation
            // WaitAny throws OperationCanceledException, and the shared task keeps running for the
            // other callers.
            Task.WaitAny(new Task[] { resultantTask }, cancellation);
            return resultantTask.GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// With forceReload, the cached copy is deleted first and the file is always downloaded.
        /// Otherwise a cached file is read directly. An unknown path, or an entry whose file is
        /// missing on disk, falls through to a download.
        /// </summary>
        private IEnumerable<TData> ProcessFileAction(
            string filePath, QCacheNodeInfo fileInfo, Interval<DateTime> interval, bool forceReload, CancellationToken cancellation)
        {
            Stream fileStream;
            if (forceReload)
            {
                filesLocalCache.Delete(filePath, cancellation);
            }
            else if (filesLocalCache.TryGetFile(filePath, out fileStream))
            {
                if (fileStream != null)
                    return this.ReadFile(fileStream, interval, cancellation);
                else
                    return null;
            }

            string error;
            // The error text is only logged. A non-null stream is still used even when an error
            // was reported.
            fileStream = this.qCacheClient.DownloadFile(filePath, out error, cancellation);
            if (!string.IsNullOrEmpty(error))
                Core.Instance.Loggers.Log($"An error occured while file downloading. File: {fileInfo.Name}. Error: {error}");
            if (fileStream == null)
                return null;

            // The download is copied into a separate MemoryStream so that the background save and
            // the parsing below do not share one stream position.
            var streamToSave = new MemoryStream();
            fileStream.CopyTo(streamToSave);
            // Rewinds the original after CopyTo so that ReadFile parses from the start. This
            // requires the downloaded stream to be seekable.
            fileStream.Seek(0, SeekOrigin.Begin);

            // The save is not awaited, and SaveFile rewinds the copy itself before writing. The
            // token can only stop the save from starting, because SaveFile is not given it.
            Task.Run(() => filesLocalCache.SaveFile(filePath, streamToSave), cancellation);

            return this.ReadFile(fileStream, interval, cancellation);
        }

        private IEnumerable<TData> ReadFile(
            Stream fileStream, Interval<DateTime> interval, CancellationToken cancellation)
        {
            // Disposing the BrotliStream at the end of this block also disposes the file stream,
            // since leaveOpen is not set. ReadCsv must therefore read all records before it
            // returns rather than yield them lazily.
            using (var decompressionStream = new BrotliStream(fileStream, CompressionMode.Decompress))
            {
                var csvReader = new CsvReader(
                    new StreamReader(decompressionStream),
                    new CsvConfiguration(CultureInfo.InvariantCulture)
                    {
                        CountBytes = false,
                        IgnoreReferences = true,
                        TrimOptions = TrimOptions.None
                    });
                // The first row is taken as the header so that records can be mapped by column
                // name.
                csvReader.Read();
                csvReader.ReadHeader();

                return this.ReadCsv(csvReader, interval, cancellation);
            }
        }

        /// <summary>
        /// Drops the client and cache references and forgets the in-flight tasks without cancelling
        /// them; tasks that are already running continue.
        /// </summary>
        public void Dispose()
        {
            this.qCacheClient = null;
            this.filesLocalCache = null;

            lock (this.tasksLocker)
            {
                this.tasksCache.Clear();
            }
        }

        /// <summary>
        /// Gets a reader positioned just after the header and must finish reading before it
        /// returns.
        /// </summary>
        protected abstract IEnumerable<TData> ReadCsv(CsvReader csv, Interval<DateTime> interval, CancellationToken cancellation);

        private QCacheNodeInfo[] GetNodesInfo(string endpoint, CancellationToken cancellation)
        {
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;

            // A listing is reused while it is younger than one hour. Example: fetched at 10:00, it
            // is served until just before 11:00, and refetched from 11:00 on.
            if (this.nodesInfoCache.TryGetValue(endpoint, out var cacheItem)
                && now - this.invalidateNodesCachePeriod < cacheItem.CreationTime)
            {
                return cacheItem.Nodes;
            }

            // The trailing slash is added for the listing request only. File paths built in
            // ProcessFile join the endpoint and name with a backslash instead.
            var nodes = this.qCacheClient.GetNodes(endpoint + "/", cancellation);
            // Failures are not cached, so the next call sends the request again.
            if (!nodes.IsSuccess || nodes.Value == null)
            {
                if (!string.IsNullOrEmpty(nodes.ErrorText))
                    Core.Instance.Loggers.Log(nodes.ErrorText);
                return null;
            }

            cacheItem = new NodesInfoCacheItem { Nodes = nodes.Value, CreationTime = now };
            // Overwrites any entry that a concurrent caller stored for the same endpoint, so the
            // last writer wins.
            this.nodesInfoCache.AddOrUpdate(endpoint, cacheItem, (_, _) => cacheItem);

            return nodes.Value;
        }

        /// <summary>
        /// Returns null when the listing is unavailable and an empty array when no file overlaps
        /// the interval.
        /// </summary>
        private QCacheNodeInfo[] GetFilesToDownload(string endpoint, Interval<DateTime> interval, CancellationToken cancellation)
        {
            var fileInfos = this.GetNodesInfo(endpoint, cancellation);
            if (fileInfos == null)
                return null;

            return fileInfos.Where(
                fileInfo =>
                    {
                        // Example: a file dated at midnight covers up to the next midnight. It is
                        // kept whenever that day and the requested interval have a non-empty
                        // intersection.
                        var file = new Interval<DateTime>(fileInfo.DateTime, fileInfo.DateTime + this.FileDuration);
                        return !interval.Intersect(file).IsEmpty;
                    })
                .ToArray();
        }

        /// <summary>
        /// Takes the span from the first file's start to the last file's end, which assumes the
        /// files are in time order, and clamps it to the request. Example: files dated day 1 and
        /// day 3 with a request from day 1 noon to day 5 give day 1 noon to day 4 midnight. An
        /// empty list throws, because First is used.
        /// </summary>
        protected Interval<DateTime> CalculateResultInterval(
            IList<QCacheNodeInfo> filesToDownload, Interval<DateTime> interval)
        {
            var filesStartTime = filesToDownload.First().DateTime;
            var filesEndTime = filesToDownload.Last().DateTime + this.FileDuration;

            // A default DateTime on either end is left as it is rather than clamped.
            if (filesStartTime != default && filesStartTime < interval.From)
                filesStartTime = interval.From;
            if (filesEndTime != default && filesEndTime > interval.To)
                filesEndTime = interval.To;

            return new Interval<DateTime>(filesStartTime, filesEndTime);
        }

        private class NodesInfoCacheItem
        {
            public QCacheNodeInfo[] Nodes { get; set; }

            public DateTime CreationTime { get; set; }
        }
    }
}
