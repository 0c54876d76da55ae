/*
 * Reads one framed chart message from a stream and turns its payload into market data records,
 * either filled into a collection at once or handed out as an async sequence. ReadMessage parses
 * an 8-byte header holding type, client id and length, reads exactly that many payload bytes and
 * passes them to the message factory. The public methods then choose a path by the concrete
 * message type. Aggregated messages go through a handler-driven reader, while batch and
 * consolidated messages use a pull reader whose current row ConvertReaderToRecord maps to a
 * record. Unknown message types throw DecodingException, and rows with unmapped change kinds are
 * skipped.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using T4;
using T4.Messages;
using Trade = T4ChartDecoder.Trade;

namespace T4ChartDecoder
{
    /// <summary>
    /// The class has no fields, so each call works only on its own locals and arguments.
    /// </summary>
    public sealed class T4BinaryDecoder
    {
        /// <summary>
        /// Consumes exactly one framed message from the stream; any bytes after its payload are
        /// left unread for the caller.
        /// </summary>
        public async Task<MarketDataCollection> DecodeAll(Stream stream, CancellationToken cancellationToken = default)
        {
            var message = await ReadMessage(stream, cancellationToken);
            
            // Only three message types are decodable; any other type the factory returns ends in a
            // DecodingException naming its MessageType.
            return message switch
            {
                MsgChartAggregatedData aggregated => DecodeAggregatedData(aggregated),
                MsgChartDataBatch batch => DecodeBatchData(batch),
                MsgChartConsolidatedData consolidated => DecodeConsolidatedData(consolidated),
                _ => throw new DecodingException(
                    $"Unsupported message type: {message.MessageType}",
                    ErrorType.InvalidFormat)
            };
        }

        /// <summary>
        /// As an async iterator, this method runs nothing until enumeration starts, so header and
        /// length errors surface on the first MoveNextAsync rather than at the call.
        /// </summary>
        public async IAsyncEnumerable<IMarketDataRecord> DecodeStream(
            Stream stream,
            [System.Runtime.CompilerServices.EnumeratorCancellation] CancellationToken cancellationToken = default)
        {
            var message = await ReadMessage(stream, cancellationToken);
            
            // The chosen inner sequence is itself lazy and gets the same token, so cancellation
            // reaches the per-row checks inside it.
            IAsyncEnumerable<IMarketDataRecord>? enumerable = message switch
            {
                MsgChartAggregatedData aggregated => StreamAggregatedData(aggregated, cancellationToken),
                MsgChartDataBatch batch => StreamBatchData(batch, cancellationToken),
                MsgChartConsolidatedData consolidated => StreamConsolidatedData(consolidated, cancellationToken),
                _ => throw new DecodingException(
                    $"Unsupported message type: {message.MessageType}",
                    ErrorType.InvalidFormat)
            };

            await foreach (var record in enumerable)
            {
                yield return record;
            }
        }

        private async Task<Message> ReadMessage(Stream stream, CancellationToken cancellationToken)
        {
            var headerBuffer = new byte[8];

            // With throwOnEndOfStream set to false, a stream that ends before 8 bytes returns a
            // short count instead of throwing, which lets the check below report it as a
            // DecodingException.
            Task<int> readHeader = stream.ReadAtLeastAsync(headerBuffer, headerBuffer.Length, false, cancellationToken).AsTask();
            if (await readHeader < 8)
                throw new DecodingException("Insufficient header data", ErrorType.InvalidFormat);

            // BitConverter uses the host byte order, so on a little-endian machine length bytes 10
            // 00 00 00 at offsets 4 to 7 read as 16.
            var messageType = (MessageType)BitConverter.ToInt16(headerBuffer, 0);
            var clientId = BitConverter.ToInt16(headerBuffer, 2);
            var length = BitConverter.ToInt32(headerBuffer, 4);

            // A zero length is allowed: the chunk buffer is empty, the loop is skipped and the
            // factory gets an empty payload.
            if (length < 0)
                throw new DecodingException("Invalid message length", ErrorType.InvalidFormat);

            using var payload = new MemoryStream();
            // The buffer is capped at 81920 bytes so a large declared length is not allocated up
            // front; a 200000-byte payload read in full chunks arrives as 81920, 81920 and 36160.
            var chunk = new byte[Math.Min(length, 81920)];
            var remaining = length;
            while (remaining > 0)
            {
                // Reads may return fewer bytes than asked, and limiting each request to the
                // remaining count keeps the loop from consuming bytes past this message.
                var read = await stream.ReadAsync(chunk.AsMemory(0, Math.Min(remaining, chunk.Length)), cancellationToken);
                // A zero-byte read means the stream ended before the declared length was reached.
                if (read == 0)
                    throw new DecodingException("Insufficient message data", ErrorType.InvalidFormat);
                payload.Write(chunk, 0, read);
                remaining -= read;
            }

            var messageBuffer = payload.ToArray();

            return Message.GetMessageFromMessageType(messageType, clientId, messageBuffer);
        }

        private MarketDataCollection DecodeAggregatedData(MsgChartAggregatedData msg)
        {
            var collection = new MarketDataCollection();

            // The memory stream wraps the message's Data array and lives only for the synchronous
            // Read below.
            using var memoryStream = new MemoryStream(msg.Data);

            var reader = new T4.ChartDataReaderAggr((Stream)memoryStream);
            // The handler appends each record to the collection as the reader walks the data, so
            // the collection is complete once Read returns.
            var handler = new AggregateDataHandler(collection);

            reader.Read(handler);

            return collection;
        }


        /// <summary>
        /// Each batch item gets its own reader, and records are appended in item order, then in row
        /// order within an item.
        /// </summary>
        private MarketDataCollection DecodeBatchData(MsgChartDataBatch msg)
        {
            var collection = new MarketDataCollection();

            T4.ChartDataReader? reader = null;
            try
            {
                foreach(var i in msg.BatchData)
                {
                    // Multi2BinaryStream items carry their payload in BinData; every other format
                    // is read from Data.
                    if (i.DataFormat == ChartDataFormat.Multi2BinaryStream)
                    {
                        reader = T4.ChartDataReader.GetChartDataReader(i.BinData, i.TradeDate, i.MarketID, i.DataFormat, T4.ChartDataType.MarketData);
                    }
                    else
                    {
                        reader = T4.ChartDataReader.GetChartDataReader(i.Data, i.TradeDate, i.MarketID, i.DataFormat, T4.ChartDataType.MarketData);
                    }

                    while (reader.Read())
                    {
                        var record = ConvertReaderToRecord(reader);
                        // A null record means the row's change kind has no mapping, so it is
                        // dropped.
                        if (record != null)
                            collection.AddRecord(record);
                    }
                }
            }
            finally
            {
                reader?.Dispose();
            }

            return collection;
        }


        private MarketDataCollection DecodeConsolidatedData(MsgChartConsolidatedData msg)
        {
            var collection = new MarketDataCollection();

            // The whole consolidated blob is read as Multi2BinaryStream with no market id
            // argument; each record takes its market id from the reader's current row.
            using var reader = T4.ChartDataReader.GetChartDataReader(msg.ConsolidatedChartData, msg.TradeDate, T4.ChartDataFormat.Multi2BinaryStream, T4.ChartDataType.MarketData);

            while (reader.Read())
            {
                var record = ConvertReaderToRecord(reader);
                if (record != null)
                    collection.AddRecord(record);
            }

            return collection;
        }

        /// <summary>
        /// The whole aggregated payload is decoded into the handler's list before the first yield,
        /// so memory grows with the record count and cancellation is checked only between yields.
        /// </summary>
        private async IAsyncEnumerable<IMarketDataRecord> StreamAggregatedData(
            MsgChartAggregatedData msg,
            [System.Runtime.CompilerServices.EnumeratorCancellation] CancellationToken cancellationToken = default)
        {
            using var memoryStream = new MemoryStream(msg.Data);
            var reader = new T4.ChartDataReaderAggr(memoryStream);

            // Collect all records first since the handler is synchronous
            var handler = new StreamingAggregateHandler();
            reader.Read(handler);

            foreach (var record in handler.Records)
            {
                cancellationToken.ThrowIfCancellationRequested();
                yield return record;
            }
        }

        /// <summary>
        /// Mirrors DecodeBatchData but yields rows one at a time. The finally block also runs when
        /// the consumer stops enumerating early and disposes the enumerator.
        /// </summary>
        private async IAsyncEnumerable<IMarketDataRecord> StreamBatchData(
            MsgChartDataBatch msg,
            [System.Runtime.CompilerServices.EnumeratorCancellation] CancellationToken cancellationToken = default)
        {
            T4.ChartDataReader? reader = null;
            try
            {
                foreach (var batchItem in msg.BatchData)
                {
                    if (batchItem.DataFormat == ChartDataFormat.Multi2BinaryStream)
                    {
                        reader = T4.ChartDataReader.GetChartDataReader(batchItem.BinData, batchItem.TradeDate, 
                            batchItem.MarketID, batchItem.DataFormat, T4.ChartDataType.MarketData);
                    }
                    else
                    {
                        reader = T4.ChartDataReader.GetChartDataReader(batchItem.Data, batchItem.TradeDate, 
                            batchItem.MarketID, batchItem.DataFormat, T4.ChartDataType.MarketData);
                    }

                    while (reader.Read())
                    {
                        // Cancellation is checked after each successful Read and before converting
                        // that row.
                        cancellationToken.ThrowIfCancellationRequested();
                        
                        var record = ConvertReaderToRecord(reader);
                        if (record != null)
                            yield return record;
                    }
                }
            }
            finally
            {
                reader?.Dispose();
            }
        }

        private async IAsyncEnumerable<IMarketDataRecord> StreamConsolidatedData(
            MsgChartConsolidatedData msg,
            [System.Runtime.CompilerServices.EnumeratorCancellation] CancellationToken cancellationToken = default)
        {
            // Unlike DecodeConsolidatedData, the blob is passed to the reader wrapped in a
            // MemoryStream rather than as the raw array.
            var memoryStream = new MemoryStream(msg.ConsolidatedChartData);
            using var reader = T4.ChartDataReader.GetChartDataReader(memoryStream, msg.TradeDate, 
                T4.ChartDataFormat.Multi2BinaryStream, T4.ChartDataType.MarketData);

            while (reader.Read())
            {
                cancellationToken.ThrowIfCancellationRequested();
                
                var record = ConvertReaderToRecord(reader);
                if (record != null)
                    yield return record;
            }
        }

        private IMarketDataRecord? ConvertReaderToRecord(T4.ChartDataReader reader)
        {
            // Copies fields from the reader's current row, so it is only meaningful after Read has
            // returned true. Settlement and HeldSettlement both build a Settlement with both
            // prices copied and differ only in IsHeld. Any change kind not listed here returns
            // null, which the callers skip.
            return reader.Change switch
            {
                ChartDataChange.Trade => new Trade
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    Price = reader.TradePrice,
                    Volume = reader.TradeVolume,
                    Side = reader.AtBidOrOffer
                },
                ChartDataChange.ModeChange => new ModeChange
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    MarketMode = reader.Mode
                },
                ChartDataChange.Settlement => new Settlement
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    SettlementPrice = reader.SettlementPrice,
                    HeldSettlementPrice = reader.SettlementHeldPrice,
                    IsHeld = false
                },
                ChartDataChange.HeldSettlement => new Settlement
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    SettlementPrice = reader.SettlementPrice,
                    HeldSettlementPrice = reader.SettlementHeldPrice,
                    IsHeld = true
                },
                ChartDataChange.OpenInterest => new OpenInterest
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    OpenInterestValue = reader.OpenInterest
                },
                ChartDataChange.VWAP => new VWAP
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    VWAPPrice = reader.VWAPrice
                },
                ChartDataChange.MarketDefinition => new MarketDefinition
                {
                    MarketId = reader.MarketID,
                    TradeDate = reader.TradeDate,
                    Time = reader.Time,
                    MinPriceIncrement = reader.MinPriceIncrement,
                    Decimals = reader.Decimals,
                    PriceCode = reader.PriceCode,
                    TickValue = reader.TickValue,
                    VPT = reader.VTT,
                    MinCabPrice = reader.MinCabPrice
                },
                _ => null
            };
        }
    }
}
