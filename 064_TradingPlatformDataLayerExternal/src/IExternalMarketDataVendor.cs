/*
 * Defines an external market data source: connecting, loading history and volume analysis with
 * their metadata, symbol lookup, and quote subscriptions delivered through an event.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.DataLayer.ExternalMarketDataVendor
{
	public interface IExternalMarketDataVendor
	{
		ConnectionResult Connect(ConnectRequestParameters connectRequestParameters);

		void Disconnect();

		HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken);

		IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters);

		VolumeAnalysisMetadata GetVolumeAnalysisMetadata();

		VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters);

		/// <summary>
		/// Returns whether the symbol id was resolved; the result is in the out parameter.
		/// </summary>
		bool TryGetMessageSymbol(string symbolId, out MessageSymbol messageSymbol);

		event EventHandler<VendorEventArgs> NewMessage;

		void SubscribeSymbol(SubscribeQuotesParameters parameters);

		void UnSubscribeSymbol(SubscribeQuotesParameters parameters);
	}

	/// <summary>
	/// Matches the LoadHistory signature, so that method fits this delegate.
	/// </summary>
	public delegate IList<IHistoryItem> LoadHistoryNativeDelegate(HistoryRequestParameters requestParameters);
}
