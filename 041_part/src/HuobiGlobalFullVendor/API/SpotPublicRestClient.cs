/*
 * Each method builds a URL from the inherited 낻내.RestEndpoint and fixed message fragments, calls
 * the inherited generic 낿 request for a typed array, and returns an empty array when that request
 * yields null.
 */
namespace HuobiGlobalFullVendor.API;

using System.Threading;
using TradingPlatform.BusinessLayer;
using 낣;

class SpotPublicRestClient : 낰내<낣냒, 낣냪, 낣냟, 낣냖, 낣냴>
{
	public SpotPublicRestClient(낣냜 vendor)
		: base(vendor)
	{
	}

	internal override 낣냡[] 낿(낣냒 symbol, CancellationToken t, out string info)
	{
		// This URL is keyed by ContractCode, while the kline request below is keyed by
		// HuobiSymbolId.
		var url = $"{낻내.RestEndpoint}{Messages.__낛()}{symbol.ContractCode}{Messages.__냫()}";
		var r = 낿<낣냡[]>(url, t, out info);
		return r ?? new 낣냡[0];
	}

	internal HuobiKline[] 낿(낣냒 symbol, HuobiGlobalPeriod period, DateTime from, DateTime to, CancellationToken t, out string info)
	{
		// Both range bounds are sent as Unix seconds through ToUnixSeconds, so from and to must be
		// DateTime values that method accepts.
		var url = $"{낻내.RestEndpoint}{Messages.__넀()}{symbol.HuobiSymbolId}{Messages.__냹()}{period.GetEnumMember()}{Messages.__넉()}{from.ToUnixSeconds()}{Messages.__낥()}{to.ToUnixSeconds()}";
		var r = 낿<HuobiKline[]>(url, t, out info);
		return r ?? new HuobiKline[0];
	}

	internal override 낣냒[] 낿(CancellationToken t, out string info)
	{
		var url = $"{낻내.RestEndpoint}{Messages.__낼()}";
		var r = 낿<낣냒[]>(url, t, out info);
		return r ?? new 낣냒[0];
	}

	internal override 낰널[] 낒(CancellationToken t, out string info)
	{
		var url = $"{낻내.RestEndpoint}{Messages.__냥()}";
		var r = 낿<낰널[]>(url, t, out info);
		return r ?? new 낰널[0];
	}
}
