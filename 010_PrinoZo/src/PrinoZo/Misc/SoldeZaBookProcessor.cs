/*
 * Keeps a local order book for one pair in step with the exchange and pushes it to the platform as
 * level-2 quotes. Start fetches the full book, pushes it as one DOMQuote snapshot, then applies
 * the diffs that arrived in the meantime. ProcessUpdate queues a diff while there is no book or
 * while older diffs are still waiting, and otherwise applies it under the book lock. Applying a
 * diff adds signed amounts per price level and pushes each changed level. It then checks a CRC32
 * of the whole book against the diff's checksum, and a mismatch drops the book and fetches a new
 * snapshot.
 */
using SoldeZa.API;
using SoldeZa.API.Models;
using SoldeZa.API.Models.MarketData;
using Force.Crc32;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo.Misc
{
    public class SoldeZaBookProcessor
    {
        private readonly ISoldeZaMarketDataApi _api;
        private readonly string _pair;
        private readonly Action<Message> _pushAction;
        private readonly CancellationToken _cancellation;
        private SoldeZaBook _book;
        /// <summary>
        /// Buffers diffs that arrive before a book exists or during a resync. It is guarded by
        /// _updateLock, while _book is guarded by _bookLock.
        /// </summary>
        private readonly Queue<SoldeZaBook> _updates;
        private readonly object _updateLock;
        private readonly object _bookLock = new object();

        public SoldeZaBookProcessor(ISoldeZaMarketDataApi api, string pair, Action<Message> pushAction, CancellationToken cancellation)
        {
            _api = api;
            _pair = pair;
            _pushAction = pushAction;
            _cancellation = cancellation;
            _updates = new Queue<SoldeZaBook>();
            _updateLock = new object();
        }

        public void Start()
        {
            lock (_bookLock) SendSnapshot();
        }

        public void ProcessUpdate(SoldeZaBook update)
        {
            lock (_updateLock)
            {
                // Queuing whenever the queue is non-empty keeps diffs in arrival order, so a new
                // diff cannot overtake ones still waiting to be drained.
                if (_book == null || _updates.Any())
                {
                    _updates.Enqueue(update);
                    return;
                }
            }
            // Applied outside the queue lock, so a checksum mismatch can fetch a snapshot without
            // holding it.
            lock (_bookLock) ApplyMBDiff(update);
        }

        private void SendSnapshot()
        {
            var data = _api.GetFullBookAsync(_pair, _cancellation).CertifyData(out SoldeZaHttpResponseError? error);
            // If the request fails the book stays null, so ProcessUpdate keeps queuing diffs.
            if (data?.Book == null) return;
            _book = data.Book;
            var time = Core.Instance.TimeUtils.DateTimeUtcNow;
            var snapshot = new DOMQuote(_pair, time);
            foreach (var kvp in _book.Bid.OrderBy(kvp => kvp.Key))
            {
                var quote = MapQuote(QuotePriceType.Bid, kvp.Key, kvp.Value, time);
                if (quote == null) continue;
                snapshot.Bids.Add(quote);
            }
            foreach (var kvp in _book.Ask.OrderBy(kvp => kvp.Key))
            {
                var quote = MapQuote(QuotePriceType.Ask, kvp.Key, kvp.Value, time);
                if (quote == null) continue;
                snapshot.Asks.Add(quote);
            }
            _pushAction?.Invoke(snapshot);
            // Replays the buffered diffs on top of the snapshot, and ApplyMBDiff skips any whose
            // sequence number is not above the snapshot's.
            while (TryDequeue(out var update))
            {
                ApplyMBDiff(update);
            }
        }

        private void ApplyMBDiff(SoldeZaBook mbUpdate)
        {
            if (_book == null) return;
            //stale message, skip the invalid message
            if (mbUpdate.SeqNumber <= _book.SeqNumber) return;
            var time = Core.Instance.TimeUtils.DateTimeUtcNow;
            UpdateBookFromMBDiff(QuotePriceType.Bid, mbUpdate, time);
            UpdateBookFromMBDiff(QuotePriceType.Ask, mbUpdate, time);
            //update sequence number
            _book.SeqNumber = mbUpdate.SeqNumber;
            // For example, with the book at sequence 10 and diffs 11 and 12 queued, each diff must
            // reproduce the server checksum after it is applied, or the book is rebuilt.
            var checkSum = CalculateChecksum();
            if (checkSum != mbUpdate.CheckSum)
            {
                // Clearing the book makes ProcessUpdate queue new diffs during the refetch, and
                // the nested SendSnapshot drains them afterwards.
                _book = null;
                SendSnapshot();
            }   
        }

        private bool TryDequeue(out SoldeZaBook data)
        {
            data = null;
            lock (_updateLock)
            {
                if (!_updates.Any()) return false;
                data = _updates.Dequeue();
                return true;
            }            
        }

        private int CalculateChecksum()
        {
            if (_book == null) return 0;
            var builder = new StringBuilder();
            foreach (var kvp in _book.Ask.OrderBy(kvp => kvp.Key))
            {
                // Each level adds its price key as received, then its amount in invariant culture.
                // Asks come before bids, and each side is sorted by the key string.
                builder.Append($"{kvp.Key}{kvp.Value.ToString(CultureInfo.InvariantCulture)}");
            }
            foreach (var kvp in _book.Bid.OrderBy(kvp => kvp.Key))
            {
                builder.Append($"{kvp.Key}{kvp.Value.ToString(CultureInfo.InvariantCulture)}");
            }
            //Compute String
            var str = builder.ToString();
            //Compute CRC32
            var crc = Crc32Algorithm.Compute(Encoding.ASCII.GetBytes(str));
            // The unsigned CRC is cast unchecked to int so it can be compared with the diff's
            // CheckSum, and values above int.MaxValue wrap to negatives.
            return (int)crc;
        }

        private void UpdateBookFromMBDiff(QuotePriceType side, SoldeZaBook update, DateTime time)
        {
            var dictionary = side == QuotePriceType.Bid ? _book.Bid : _book.Ask;
            var updateDictionary = side == QuotePriceType.Bid ? update.Bid : update.Ask;
            foreach (var kvp in updateDictionary)
            {
                var value = kvp.Key;
                if (dictionary.ContainsKey(value))
                {
                    // Diff amounts are deltas: 1.5 added to a level holding 2.0 leaves 3.5, and
                    // -2.0 removes that level.
                    dictionary[value] += kvp.Value;
                }
                else
                {
                    dictionary[value] = kvp.Value;
                }
                var amount = dictionary[value];
                if (amount == 0)
                {
                    dictionary.Remove(value);
                }
                // A removed level is still pushed with amount 0, which MapQuote marks Closed.
                var quote = MapQuote(side, value, amount, time);
                if (quote == null) continue;
                _pushAction?.Invoke(quote);
            }
        }

        private Level2Quote MapQuote(QuotePriceType side, string key, double amount, DateTime time)
        {
            // A key that does not parse as a number stays in the book but is never pushed.
            var parsed = double.TryParse(key, NumberStyles.Number, CultureInfo.InvariantCulture, out var price);
            if (!parsed) return null;
            return new Level2Quote(side, _pair, key, price, amount, time) { Closed = amount == 0 };
        }
    }
}
