using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using System.Linq;

namespace 냡
{
	/// <summary>
	/// Rebuilds one symbol's order book from order events. Snapshot events fill bid and ask maps
	/// keyed by order index, and later events are passed on one by one.
	/// </summary>
	internal class OrderBookReconstructor(CandleSymbol candleSymbol)
	{
		private bool IN_PROGRESS = true;
		private bool SNAPSHOT_STARTED;
		private bool SNAPSHOT_RECONSTRUCTED;
		private readonly Dictionary<long, IDxOrder> ASK_SIDE = [];
		private readonly Dictionary<long, IDxOrder> BID_SIDE = [];
		private readonly CandleSymbol CANDLE_SYMBOL = candleSymbol;

		public event OrderBookHadlerDelegate OrderBookReconstructed;

		public event DXFeedDePthOrderHandlerDelegate OrderChanged;

		internal CandleSymbol CandleSymbol => CANDLE_SYMBOL;

		internal void OnOrder(IDxOrder order)
		{
			var removeAskEntry = false;
			var removeBidEntry = false;

			// An undefined side or a remove flag deletes the index from both sides.
			if (order.Side == Side.Undefined || order.EventFlags.HasFlag(EventFlag.RemoveEvent))
			{
				removeAskEntry = ASK_SIDE.Remove(order.Index);
				removeBidEntry = BID_SIDE.Remove(order.Index);
			}
			else if (order.Side == Side.Buy)
			{
				//TOB has both sides and we don't want to add it as real order
				if (!double.IsNaN(order.Price))
					BID_SIDE[order.Index] = order;

				// An index that switches side is dropped from the other side, and that removal is
				// reported.
				removeAskEntry = ASK_SIDE.Remove(order.Index);
			}
			else if (order.Side == Side.Sell)
			{
				//TOB has both sides and we don't want to add it as real order
				if (!double.IsNaN(order.Price))
					ASK_SIDE[order.Index] = order;

				removeBidEntry = BID_SIDE.Remove(order.Index);
			}

			if (IN_PROGRESS)
			{
				// A snapshot begin wipes both sides, keeping only the order that carries it. It is honoured only until the first
				// complete snapshot or the next Initialize.
				if (order.EventFlags.HasFlag(EventFlag.SnapshotBegin))
				{
					Initialize();
					if (!order.EventFlags.HasFlag(EventFlag.RemoveEvent) && !double.IsNaN(order.Price))
					{
						if (order.Side == Side.Buy)
							BID_SIDE[order.Index] = order;
						else if (order.Side == Side.Sell)
							ASK_SIDE[order.Index] = order;
					}
					SNAPSHOT_STARTED = true;
					SNAPSHOT_RECONSTRUCTED = false;
				}

				if (order.EventFlags.HasFlag(EventFlag.SnapshotEnd) && SNAPSHOT_STARTED)
				{
					SNAPSHOT_STARTED = false;
					SNAPSHOT_RECONSTRUCTED = true;
					IN_PROGRESS = false;
				}
			}

			// The whole book is published once, after the snapshot ends and no transaction is
			// pending. Until then no single order is reported.
			if (SNAPSHOT_RECONSTRUCTED)
			{
				if (!order.EventFlags.HasFlag(EventFlag.TxPending))
				{
					OrderBookReconstructed?.Invoke(CandleSymbol.ToString(), ASK_SIDE.Values, BID_SIDE.Values);
					SNAPSHOT_STARTED = false;
					SNAPSHOT_RECONSTRUCTED = false;
				}
			}
			else if (!SNAPSHOT_STARTED)
			{
				//this is update or remove
				if (order.EventFlags.HasFlag(EventFlag.RemoveEvent) && !removeAskEntry && !removeBidEntry)
					return;
				OrderChanged?.Invoke(CandleSymbol.ToString(), order, removeAskEntry, removeBidEntry, order.EventFlags.HasFlag(EventFlag.RemoveEvent));
			}
		}

		public void Initialize()
		{
			SNAPSHOT_STARTED = false;
			SNAPSHOT_RECONSTRUCTED = false;
			IN_PROGRESS = true;
			ASK_SIDE.Clear();
			BID_SIDE.Clear();
		}
	}
}
