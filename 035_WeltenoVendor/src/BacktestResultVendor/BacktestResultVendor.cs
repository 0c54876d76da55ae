/*
 * Replays a saved trading session as a read-only vendor. Connect checks a data directory,
 * deserializes an XML snapshot of exchanges, symbols, accounts, assets, balances, positions and
 * open orders, opens local storages for trades and orders history, and takes a symbol dictionary
 * from the connection settings. The Get methods then serve the stored messages, while LoadHistory
 * and GetHistoryMetadata hand history work to the source symbols, keyed by symbol id. Connect must
 * succeed before any Get or Load call, because those methods dereference fields it sets.
 * Disconnect disposes both storages and clears the snapshot.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;
using TradingPlatform.BusinessLayer.Integration;

namespace BacktestResultVendor;

public class BacktestResultVendor : Vendor
{
	/// <summary>
	/// Declares two connection settings: the directory path as a string, and an object setting
	/// whose value Connect expects to be an IDictionary&lt;string, Symbol&gt;.
	/// </summary>
	public static VendorMetaData GetVendorMetaData()
	{
		return new VendorMetaData
		{
			VendorName = nameof(BacktestResultVendor),
			GetConnectionParameters = () => new List<SettingItem>()
			{
				new SettingItemString("DataDirectoryPath"),
				new SettingItemObject("HistorySource"),

			}
		};
	}

	private SnapshotData snapshot;
	private UsersTradesStorage savedTrades;
	private OrdersHistoryStorage savedOrdersHistory;
	/// <summary>
	/// Maps snapshot symbol ids to symbols that supply history and history metadata.
	/// </summary>
	private IDictionary<string, Symbol> historySource;

	public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
	{
		var dataDirectoryPath = connectRequestParameters.ConnectionSettings.GetValue<string>("DataDirectoryPath");
		if(string.IsNullOrEmpty(dataDirectoryPath))
			return ConnectionResult.CreateFail("Data directory is empty");
		if(!Directory.Exists(dataDirectoryPath))
			return ConnectionResult.CreateFail("Data does not exist");

		// 1) Load snapshot
		var snapshotPath = Path.Combine(dataDirectoryPath, "snapshot.xml");
		if(!File.Exists(snapshotPath))
			return ConnectionResult.CreateFail("Snapshot does not exist");
		// The factory builds an empty SnapshotData for each node. Only the first result is used,
		// and an empty or mistyped result fails with the same message as a missing file.
		if(Serializer.DeserializeXML(snapshotPath, out var _,
			   node => new SnapshotData()).FirstOrDefault() is not SnapshotData snapshotData)
			return ConnectionResult.CreateFail("Snapshot does not exist");
		snapshot = snapshotData;

		// 2) Load user trades
		var tradesPath = Path.Combine(dataDirectoryPath, "user-trades.db");
		if(!File.Exists(tradesPath))
			return ConnectionResult.CreateFail("Trades storage does not exist");
		savedTrades = UsersTradesStorage.Create(tradesPath);

		// 3) Load orders history
		var ordersHistoryPath = Path.Combine(dataDirectoryPath, "orders-history.db");
		if(!File.Exists(ordersHistoryPath))
			return ConnectionResult.CreateFail("Orders history storage does not exist");
		// Both storages opened here stay open until Disconnect disposes them.
		savedOrdersHistory = OrdersHistoryStorage.Create(ordersHistoryPath);

		// 4) Load history source
		if(connectRequestParameters.ConnectionSettings.GetItemByName("HistorySource") is SettingItemObject source
		   && source.Value is IDictionary<string, Symbol> data)
		{
			this.historySource = data;
		}
		// Connect sets this field only when the setting holds a dictionary and never clears it,
		// and Disconnect does not clear it either, so a dictionary from an earlier Connect still
		// passes this check.
		if(this.historySource == null)
			return ConnectionResult.CreateFail("History storage have not found");

		return ConnectionResult.CreateSuccess("None");
	}

	public override void Disconnect()
	{
		this.snapshot = null;
		if(this.savedTrades != null)
		{
			this.savedTrades.Dispose();
			this.savedTrades = null;
		}
		if(this.savedOrdersHistory != null)
		{
			this.savedOrdersHistory.Dispose();
			this.savedOrdersHistory = null;
		}
		base.Disconnect();
	}

	public override IList<MessageExchange> GetExchanges(CancellationToken token)
	{
		return this.snapshot.ExchangeMessages.ToList();
	}
	public override IList<MessageSymbol> GetSymbols(CancellationToken token)
	{
		// Each symbol message is copied, and its history metadata comes from the source symbol
		// with the same id, or from that symbol's connection when the symbol's own metadata is
		// null. A snapshot symbol id missing from historySource throws KeyNotFoundException.
		return this.snapshot.SymbolMessages
			.Select(x => new MessageSymbol(x)
			{
				HistoryMetadata = this.historySource[x.Id].HistoryMetadata ?? this.historySource[x.Id].Connection.HistoryMetaData
			})
			.ToList() ?? [];
	}
	public override IList<MessageAccount> GetAccounts(CancellationToken token)
	{
		// Union merges account and crypto account messages and drops duplicates by default
		// equality. A null AccountMessages yields an empty list.
		return (this.snapshot.AccountMessages?.Union(this.snapshot.CryptoAccounts)?.ToList()) ?? [];
	}
	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		return this.snapshot.AssetsMessages.ToList() ?? [];
	}
	public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
	{
		return this.snapshot.AssetBalances.ToList() ?? [];
	}
	public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
	{
		return this.snapshot.PositionMessages.ToList() ?? [];
	}
	public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
	{
		return this.snapshot.OpenOrdersMessages.ToList() ?? [];
	}

	public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
	{
		// Each allowed list is the distinct union over source symbols with non-null metadata. For
		// example, aggregations {A, B} and {B} give {A, B}.
		return new()
		{
			UseHistoryLocalCache = false,
			AllowedAggregations = this.historySource.Values
				.Select(x => x.HistoryMetadata)
				.Where(x => x != null)
				.SelectMany(x => x.AllowedAggregations)
				.Distinct()
				.ToArray(),
			AllowedPeriodsHistoryAggregationTime = this.historySource.Values
				.Select(x => x.HistoryMetadata)
				.Where(x => x != null)
				.SelectMany(x => x.AllowedPeriodsHistoryAggregationTime)
				.Distinct()
				.ToArray(),
			AllowedHistoryTypesHistoryAggregationTime = this.historySource.Values
				.Select(x => x.HistoryMetadata)
				.Where(x => x != null)
				.SelectMany(x => x.AllowedHistoryTypesHistoryAggregationTime)
				.Distinct()
				.ToArray(),
			AllowedHistoryTypesHistoryAggregationTick = this.historySource.Values
				.Select(x => x.HistoryMetadata)
				.Where(x => x != null)
				.SelectMany(x => x.AllowedHistoryTypesHistoryAggregationTick)
				.Distinct()
				.ToArray()
		};
	}

	public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
	{
		// Symbols not in historySource are left to the base implementation.
		if(!this.historySource.TryGetValue(requestParameters.SymbolId, out var symbol)) return base.LoadHistory(requestParameters);
		// The copy keeps the caller's ForceReload unchanged.
		var newParameters = requestParameters.Copy;
		newParameters.ForceReload = false;
		var history = symbol.GetHistory(newParameters);
		// Items are read by index from the beginning, so the list keeps the history's order from 0
		// to Count − 1.
		return Enumerable.Range(0, history.Count).Select(i => history[i, SeekOriginHistory.Begin]).ToList();
	}

	public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
	{
		// Stored chunks are sorted by their interval start before flattening, so trades come out
		// chunk by chunk in time order. The out value is discarded.
		return this.savedTrades.Load(new(parameters.From, parameters.To), out _)
			.OrderBy(i => i.Interval.From)
			.SelectMany(i => i.Trades)
			.ToList();
	}

	public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
	{
		// Uses the same chunk ordering as GetTrades, applied to the orders history storage.
		return this.savedOrdersHistory.Load(new(parameters.From, parameters.To), out _)
			.OrderBy(i => i.Interval.From)
			.SelectMany(i => i.OrdersHistory)
			.ToList();
	}
}
