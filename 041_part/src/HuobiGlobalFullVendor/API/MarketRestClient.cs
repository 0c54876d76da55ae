/*
 * Each request method builds a URL from the vendor's RestEndpoint, fixed message fragments and the
 * symbol's HuobiSymbolId, then fetches a typed array through the inherited generic 낿 call. If that
 * call yields null, the method returns an empty array instead. For streams, it supplies its own
 * metadata for the 낰냅.냐넇 type and defers every other type to the base class. Incoming order book
 * messages raise SnapshotReceived only when they are snapshots, and all other message kinds go to
 * the base handler.
 */
namespace HuobiGlobalFullVendor.API;

using System.Threading;
using TradingPlatform.BusinessLayer;
using 낣;

class MarketRestClient : HuobiAccountConnectionBase<낣냿>
{
	protected readonly 낣냕 restVendor;
	internal event 낰넃<낣냿>? SnapshotReceived;

	public MarketRestClient(낣냕 vendor)
		: base(vendor)
	{
		// The vendor is passed to the base class and also kept here, so RestEndpoint can be read
		// when URLs are built.
		restVendor = vendor;
	}

	internal override 낣냡[] 낿(낣냿 symbol, CancellationToken t, out string info)
	{
		var url = $"{restVendor.RestEndpoint}{Messages.__냽()}{symbol.HuobiSymbolId}{Messages.__냫()}";
		var r = 낿<낣냡[]>(url, t, out info);
		// Callers never get null, so the result can be iterated without a check, and info carries
		// whatever the base request reported.
		return r ?? new 낣냡[0];
	}

	internal virtual HuobiKline[] 낿(낣냿 symbol, HuobiGlobalPeriod period, int size, CancellationToken t, out string info)
	{
		// The period is written into the URL as its enum-member text, followed by the requested
		// size.
		var url = $"{restVendor.RestEndpoint}{Messages.__낝()}{symbol.HuobiSymbolId}{Messages.__냹()}{period.GetEnumMember()}{Messages.__낹()}{size}";
		var r = 낿<HuobiKline[]>(url, t, out info);
		return r ?? new HuobiKline[0];
	}

	internal override 낣냿[] 낿(CancellationToken t, out string info)
	{
		var url = $"{restVendor.RestEndpoint}{Messages.__내()}";
		var r = 낿<낣냿[]>(url, t, out info);
		return r ?? new 낣냿[0];
	}

	internal 낣낶[] 낭(CancellationToken t, out string info)
	{
		var url = $"{restVendor.RestEndpoint}{Messages.__낯()}";
		var r = 낿<낣낶[]>(url, t, out info);
		return r ?? new 낣낶[0];
	}

	protected override bool 낿(낣냿 instrument, 낰냅 type, out StreamConnectionManager.Models.StreamMetadata? streamMetaData)
	{
		if (type == 낰냅.냐넇)
		{
			streamMetaData = new()
			{
				Name = $"{Messages.__낪()}{instrument.HuobiSymbolId}{Messages.__낱()}",
				Topic = Messages.__냓(),
			};
		}
		else
		{
			return base.낿(instrument, type, out streamMetaData);
		}
		// On this branch the metadata was just assigned, so this always returns true.
		return streamMetaData != null;
	}

	protected override void 낿(SymbolFeedRegistry<낣냿> instrument, StreamConnectionManager.Models.StreamMetadata streamMetaData, object message)
	{
		if (message is HuobiOrderBook diff)
		{
			// Order book messages that are not snapshots are dropped here and never reach the base
			// handler.
			if (diff.IsSnapshot)
			{
				SnapshotReceived?.Invoke(instrument.Symbol, diff);
			}
		}
		else
		{
			base.낿(instrument, streamMetaData, message);
		}
	}

	protected override StreamConnectionManager.Abstractions.IStreamConnectionAdapter 낿() => new 낣냠(this);
}
