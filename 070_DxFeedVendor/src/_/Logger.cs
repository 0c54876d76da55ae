/*
 * Appends time-and-sale records to a text file in batches: Write formats each record on a pool
 * task, then adds it to a shared batch that is written to the file and cleared once it holds 20
 * lines.
 */
using TradingPlatform.BusinessLayer.Utils;

namespace 냡
{
	internal class Logger(string filePath, int batchPayloadSize)
	{
		private readonly ActionBufferedProcessor BUFFERED_PROCESSOR = new();
		private readonly IList<string> LOG_BATCH = new List<string>(batchPayloadSize);
		private readonly string FILE_PATH = filePath;
		private readonly int BATCH_PAYLOAD_SIZE = batchPayloadSize;
		private bool IN_PROGRESS;

		internal void Start()
		{
			IN_PROGRESS = true;
			BUFFERED_PROCESSOR.Start();
		}

		internal void Stop()
		{
			IN_PROGRESS = false;
			BUFFERED_PROCESSOR.Stop();
		}

		internal void Write(com.dxfeed.api.events.IDxTimeAndSale taq)
		{
			Task.Factory.StartNew(() =>
			{
				// Each line carries the event time, index, validity flag, price, size and
				// aggressor side, each after a fixed label and mostly tab-separated.
				var sb = new System.Text.StringBuilder()
					.Append(Namespaces.원_Ḧḧ)
					.Append(taq.Time.ToString(Namespaces.원_Ṗṗ))
					.Append('\t')
					.Append(Namespaces.원_Ẇẇ)
					.Append(taq.Index)
					.Append(Namespaces.원_Ẅẅ)
					.Append(Namespaces.원_Ẹẹ)
					.Append(taq.IsValidTick)
					.Append('\t')
					.Append(Namespaces.원_Ḟḟ)
					.Append(taq.Price)
					.Append('\t')
					.Append(Namespaces.원_Ẫẫ)
					.Append(taq.Size)
					.Append('\t')
					.Append(Namespaces.원_Ẳẳ)
					.Append(taq.AggressorSide);

				Write(sb.ToString());
			});
		}

		private void Write(string log)
		{
			// The lock keeps concurrent formatting tasks from touching the list or the file at the
			// same time.
			lock (LOG_BATCH)
			{
				LOG_BATCH.Add(log);

				if (LOG_BATCH.Count >= 20)
				{
					File.AppendAllLines(FILE_PATH, LOG_BATCH);
					LOG_BATCH.Clear();
				}
			}
		}
	}
}
