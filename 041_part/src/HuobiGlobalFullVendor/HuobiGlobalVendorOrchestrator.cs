/*
 * Wraps several vendor instances behind one Vendor. Connect starts every vendor's connect task
 * with one shared CancellationTokenSource, polls the tasks, and forwards each vendor's NewMessage
 * events through PushMessage. Symbol types, symbols, assets and history metadata are merged across
 * connectedVendors. History loads and subscriptions are routed to the first vendor whose 냶 accepts
 * the symbol id. connectedVendors is the only shared state: Connect fills it and Disconnect
 * empties it, so every other call works only on vendors added by the last Connect.
 */
namespace HuobiGlobalFullVendor;

using 낣;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

class HuobiGlobalVendorOrchestrator : Vendor
{
	protected List<낣냋> connectedVendors = new();

	private readonly 낣냋[] vendors;

	public HuobiGlobalVendorOrchestrator(params 낣냋[] vendors) => this.vendors = vendors;

	public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
	{
		connectedVendors.Clear();
		var tasks = new List<Task<ConnectionResult>>();
		var cts = new CancellationTokenSource();
		foreach (var vendor in vendors)
		{
			// A vendor is added before its connect finishes, so one whose connect fails stays
			// listed until Disconnect.
			connectedVendors.Add(vendor);
			vendor.NewMessage += OnVendorNewMessage;
			tasks.Add(vendor.낒(connectRequestParameters, cts));
		}

		var hasUncompletedTask = true;
		// Each pass waits 300 ms and scans the tasks in order. It returns on the first finished
		// task that has an exception or a non-empty result message, and it cancels the shared
		// source so the others can stop. For example, if the second of two vendors finishes with
		// message M while the first is still running, that pass returns M.
		while (hasUncompletedTask)
		{
			Thread.Sleep(300);
			hasUncompletedTask = false;
			foreach (var task in tasks)
			{
				if (task.IsCompleted && task.Exception == null)
				{
					// A cancelled result cancels the other tasks but does not return by itself, so
					// the loop keeps waiting until the remaining tasks finish.
					if (task.Result.Cancelled && !cts.IsCancellationRequested)
					{
						cts.Cancel();
						continue;
					}
					// A finished result with an empty message counts as success and lets the scan
					// move on.
					if (string.IsNullOrEmpty(task.Result.Message))
					{
						continue;
					}
					if (!cts.IsCancellationRequested)
					{
						cts.Cancel();
					}
					return task.Result;
				}
				if (task.Exception != null)
				{
					if (!cts.IsCancellationRequested)
					{
						cts.Cancel();
					}
					return ConnectionResult.CreateFail(task.Exception.GetFullMessageRecursive(), null);
				}
				// Only a task that has not finished reaches this point, because every finished
				// task either continues or returns above.
				hasUncompletedTask = true;
			}
		}

		// When all tasks end without a message or an exception, only the caller's token decides
		// between success and cancelled, and both use the same message text.
		if (!connectRequestParameters.CancellationToken.IsCancellationRequested)
		{
			return ConnectionResult.CreateSuccess(Messages.__냨(), null);
		}

		return ConnectionResult.CreateCancelled(Messages.__냨());
	}

	public override void OnConnected(CancellationToken token)
	{
		foreach (var v in connectedVendors)
		{
			v.OnConnected(token);
		}
	}

	public override PingResult Ping()
	{
		// The state is Disconnected if no vendors are listed or any of them reports not connected.
		// Otherwise only the first vendor's ping is returned.
		return connectedVendors.Count == 0 || connectedVendors.Any(x => !x.IsConnected)
			? new PingResult { State = PingEnum.Disconnected }
			: connectedVendors[0].Ping();
	}

	public override void Disconnect()
	{
		foreach (var v in connectedVendors)
		{
			// The handler is detached before each disconnect, so no vendor messages are pushed
			// after this point.
			v.NewMessage -= OnVendorNewMessage;
			v.Disconnect();
		}

		connectedVendors.Clear();

		base.Disconnect();
	}

	public override IList<MessageRule> GetRules(CancellationToken token) => new List<MessageRule>
	{
		new() { Name = Messages.__냺(), Value = false },
	};

	public override IList<MessageExchange> GetExchanges(CancellationToken token) => new List<MessageExchange>
	{
		new() { Id = Messages.__낳(), ExchangeName = Messages.__냈() },
	};

	public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
	{
		var symbolTypes = new List<SymbolType>();
		foreach (var v in connectedVendors)
		{
			var syms = v.GetSymbolTypes(token);
			if (syms != null)
			{
				// Results are concatenated without removing duplicates. The symbol list below is
				// built the same way.
				symbolTypes.AddRange(syms.SymbolTypes);
			}
		}

		return new MessageSymbolTypes { SymbolTypes = symbolTypes };
	}

	public override IList<MessageSymbol> GetSymbols(CancellationToken token)
	{
		var allSymbols = new List<MessageSymbol>();
		foreach (var v in connectedVendors)
		{
			var syms = v.GetSymbols(token);
			if (syms != null)
			{
				allSymbols.AddRange(syms);
			}
		}

		return allSymbols;
	}

	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		var newMessageAssets = new Dictionary<string, MessageAsset>();
		foreach (var v in connectedVendors)
		{
			var newest = v.GetAssets(token);
			if (newest != null)
			{
				foreach (var msg in newest)
				{
					// An asset Id reported by several vendors keeps the value from the last vendor
					// in list order.
					newMessageAssets[msg.Id] = msg;
				}
			}
		}

		return newMessageAssets.Values.ToList();
	}

	public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
	{
		var allowedAggregations = new List<string>();
		var allowedPeriodsHistoryAggregationTime = new List<Period>();
		var allowedHistoryTypesHistoryAggregationTime = new List<HistoryType>();
		var allowedHistoryTypesHistoryAggregationTick = new List<HistoryType>();

		foreach (var v in connectedVendors)
		{
			var hm = v.GetHistoryMetadata(cancelationToken);
			if (hm != null)
			{
				allowedAggregations.AddRange(hm.AllowedAggregations);
				allowedPeriodsHistoryAggregationTime.AddRange(hm.AllowedPeriodsHistoryAggregationTime);
				allowedHistoryTypesHistoryAggregationTime.AddRange(hm.AllowedHistoryTypesHistoryAggregationTime);
				allowedHistoryTypesHistoryAggregationTick.AddRange(hm.AllowedHistoryTypesHistoryAggregationTick);
			}
		}

		// Distinct merges entries shared by several vendors, in first-seen order.
		return new HistoryMetadata
		{
			AllowedAggregations = allowedAggregations.Distinct().ToArray(),
			AllowedPeriodsHistoryAggregationTime = allowedPeriodsHistoryAggregationTime.Distinct().ToArray(),
			AllowedHistoryTypesHistoryAggregationTime = allowedHistoryTypesHistoryAggregationTime.Distinct().ToArray(),
			AllowedHistoryTypesHistoryAggregationTick = allowedHistoryTypesHistoryAggregationTick.Distinct().ToArray(),
		};
	}

	public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
	{
		if (TryGetVendor(requestParameters.SymbolId, out 낣냋 vendor))
		{
			return vendor.LoadHistory(requestParameters);
		}

		// A symbol that no vendor claims falls back to the base implementation, while the
		// subscribe and unsubscribe calls below simply ignore it.
		return base.LoadHistory(requestParameters);
	}

	public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		if (TryGetVendor(parameters.SymbolId, out 낣냋 vendor))
		{
			vendor.SubscribeSymbol(parameters);
		}
	}

	public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		if (TryGetVendor(parameters.SymbolId, out 낣냋 vendor))
		{
			vendor.UnSubscribeSymbol(parameters);
		}
	}

	protected bool TryGetVendor(string symbol, out 낣냋 vendor)
	{
		// The first match in connectedVendors order wins, so the order of the constructor
		// arguments decides which vendor gets an ambiguous symbol.
		vendor = connectedVendors?.FirstOrDefault(t => t.냶(symbol));
		return vendor != null;
	}

	private void OnVendorNewMessage(object sender, VendorEventArgs vendorEventArgs) => PushMessage(vendorEventArgs.Message);
}
