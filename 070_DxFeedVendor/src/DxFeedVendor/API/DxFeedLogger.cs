/*
 * Formats time-and-sale events as tab-separated text lines and appends them to a file in batches.
 * Log(IDxTimeAndSale) only pushes a closure into the buffered processor. When that closure runs,
 * it builds the line and passes it to the private Log(string), which collects lines in a list and
 * appends the whole batch to the file once 20 are held. Start and Stop set the started flag and
 * start or stop the processor.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using com.dxfeed.api.events;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API
{
    internal class DxFeedLogger
    {
        /// <summary>
        /// Runs the pushed formatting-and-write actions; within this class the list and the file
        /// are touched only from inside those actions.
        /// </summary>
        private readonly ActionBufferedProcessor bufferedProcessor;
        private readonly IList<string> logs;
        private readonly string filePath;
        private readonly int logsBufferSize;
        private bool isStarted;

        public DxFeedLogger(string filePath, int bufferSize)
        {
            this.logsBufferSize = bufferSize;
            this.filePath = filePath;
            this.bufferedProcessor = new ActionBufferedProcessor();
            this.logs = new List<string>(this.logsBufferSize);
        }

        internal void Start()
        {
            this.isStarted = true;
            this.bufferedProcessor.Start();
        }

        internal void Stop()
        {
            this.isStarted = false;
            this.bufferedProcessor.Stop();
        }

        internal void Log(IDxTimeAndSale timeAndSale)
        {
            // The closure captures the event object, so its fields are read when the action runs,
            // not when Log is called.
            this.bufferedProcessor.Push(() =>
            {
                // Time uses the round-trip "O" format; each field is written as Name:value, with
                // tabs between fields.
                var message = new StringBuilder()
                                .Append("Time:").Append(timeAndSale.Time.ToString("O")).Append('\t')
                                .Append("Index:").Append(timeAndSale.Index).Append("\t")
                                .Append("IsValidTick:").Append(timeAndSale.IsValidTick).Append('\t')
                                .Append("Price:").Append(timeAndSale.Price).Append('\t')
                                .Append("Size:").Append(timeAndSale.Size).Append('\t')
                                .Append("AggressorSide:").Append(timeAndSale.AggressorSide);
                this.Log(message.ToString());
            });
        }
        private void Log(string message)
        {
            this.logs.Add(message);
            // Example: the 20th buffered message makes the count 20, so all 20 lines are appended
            // in one call and the list starts over empty; a batch below that count stays in
            // memory.
            if (this.logs.Count >= 20)
            {
                // AppendAllLines creates the file if it does not exist and writes each message
                // followed by a newline.
                File.AppendAllLines(this.filePath, this.logs);
                this.logs.Clear();
            }
        }
    }
}
