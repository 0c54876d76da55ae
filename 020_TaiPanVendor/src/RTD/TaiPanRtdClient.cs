using System.Diagnostics;
using TaiPanVendor.RTD.Models;
using TaiPanVendor.Settings;
using TPRAccess;
using TradingPlatform.BusinessLayer;

namespace TaiPanVendor.RTD;

/// <summary>
/// The vendor's client of a TAI-PAN RTD server: the session, search and charts of TaiPanConnection, its push-feed
/// callbacks, and the connection status for Ping. The settings carry the server's TCP/IP address where the older
/// generation kept the user id.
/// </summary>
internal class TaiPanRtdClient
{
	private readonly TaiPanConnection _connection;
	private volatile bool _disconnected;

	public event Action OnDisconnected;

	public TaiPanRtdClient(TaiPanClientSettings settings)
	{
		_connection = new TaiPanConnection(settings);
	}

	/// <summary>Logs in and connects the push feed; false with the server's reason when that fails.</summary>
	public bool Initialize(CancellationToken token, out string error) => _connection.Login(token, out error);

	public TPRUserInfo GetUserInfo() => _connection.GetUserInfo();

	public void Stop()
	{
		_disconnected = true;
		_connection.Disconnect();
	}

	#region Push feed callbacks

	public void Subscribe(TaiPanConnection.Delegate_OnSubscribedSymbolUpdated callback) => _connection.OnSubscribedSymbolUpdated += callback;
	public void Subscribe(TaiPanConnection.Delegate_OnLastPriceUpdated callback) => _connection.OnLastPriceUpdated += callback;
	public void Subscribe(TaiPanConnection.Delegate_OnOrderBookUpdated callback) => _connection.OnOrderBookUpdated += callback;
	public void Subscribe(TaiPanConnection.Delegate_OnDayBarUpdated callback) => _connection.OnDayBarUpdated += callback;

	public void Unsubscribe(TaiPanConnection.Delegate_OnSubscribedSymbolUpdated callback) => _connection.OnSubscribedSymbolUpdated -= callback;
	public void Unsubscribe(TaiPanConnection.Delegate_OnLastPriceUpdated callback) => _connection.OnLastPriceUpdated -= callback;
	public void Unsubscribe(TaiPanConnection.Delegate_OnOrderBookUpdated callback) => _connection.OnOrderBookUpdated -= callback;
	public void Unsubscribe(TaiPanConnection.Delegate_OnDayBarUpdated callback) => _connection.OnDayBarUpdated -= callback;

	#endregion

	public void Subscribe(TPRSymbol symbol, SubscribeQuoteType subscribeType) => _connection.Subscribe(symbol, subscribeType);

	public void Unsubscribe(TPRSymbol symbol, SubscribeQuoteType subscribeType) => _connection.Unsubscribe(symbol, subscribeType);

	/// <summary>
	/// Times one request to the server; when the server no longer answers, the connection counts as lost and
	/// OnDisconnected is raised (once).
	/// </summary>
	public TimeSpan UpdateConnectionStatusAndTimePing()
	{
		var stopwatch = Stopwatch.StartNew();
		try
		{
			_connection.GetUserInfo();
			return stopwatch.Elapsed;
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
			if (!_disconnected)
			{
				_disconnected = true;
				OnDisconnected?.Invoke();
			}
			return TimeSpan.Zero;
		}
	}

	/// <summary>Every symbol of a service type (TaiPanConstants) on an exchange (0: all exchanges).</summary>
	public List<TPRSymbol> GetSymbols(int serviceType, long exchangeId, CancellationToken token)
		=> _connection.SearchSymbols(string.Empty, serviceType, exchangeId, token);

	/// <summary>Symbols of any type whose code or title matches the filter, on an exchange (0: all exchanges).</summary>
	public List<TPRSymbol> GetSymbols(string filter, long exchangeId, CancellationToken token)
		=> _connection.SearchAllProvidedSymbols(filter ?? string.Empty, exchangeId, token);

	/// <summary>The futures of a product (its name before the exchange) on an exchange.</summary>
	public List<TPRSymbol> GetDerivatives(string productName, long exchangeId, CancellationToken token)
		=> _connection.SearchSymbols(productName, exchangeId, token);

	/// <summary>The symbol with that number.</summary>
	public IEnumerable<TPRSymbol> GetSymbol(string symbolId)
		=> _connection.SearchAllProvidedSymbols(symbolId, 0, CancellationToken.None).Where(s => s.SymbolNo.ToString() == symbolId);

	/// <summary>Ticks of the history type (trades, bids or asks) between two UTC times; times in server local time.</summary>
	public List<TPRQuoteTick> GetTicks(TPRSymbol symbol, DateTime fromUtc, DateTime toUtc, HistoryType historyType)
		=> _connection.GetCandleQuoteTicks(symbol, fromUtc, toUtc, historyType);

	/// <summary>Candles of the aggregation's period between two UTC times; times in server local time.</summary>
	public List<TPRCandle> GetCandle(TPRSymbol symbol, HistoryAggregation aggregation, DateTime fromUtc, DateTime toUtc)
		=> _connection.GetCandleChart(symbol, aggregation, fromUtc, toUtc);
}
