/*
 * Builds a simulator that takes its instruments, history and market data from another Vendor
 * chosen in the connection settings. Connect reads that vendor, subscribes to its messages and
 * loads a snapshot derived from its catalog into the data source. Incoming quotes go through the
 * inherited buffer, while other messages are pushed straight on. Each subscribed symbol gets a
 * generator bound to the same vendor.
 */
using TradingEmulator.CrosssRates;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingEmulator.TradingSimulationWithExternalSorce

{
	/// <summary>
	/// Represents the abstract class <see cref="TradeServerEmulatorVendorBase"/> using additional trading data source 
	/// </summary>
	public abstract class TradingSimulatorWithSourceVendor : TradeServerEmulatorVendorExternalQuoteGenerator
	{
		/// <summary>
		/// The same name serves as VendorName and in the metadata.
		/// </summary>
		private const string SimulatorName = nameof(TradingSimulatorWithSourceVendor);
		private Vendor _tradeServerVendor;
		protected override string VendorName => SimulatorName;

		public static VendorMetaData GetVendorMetaData() => new()
		{
			VendorName = SimulatorName,
			GetConnectionParameters = () =>
			[
				new SettingItemObject(Strings.Vendor, null)
			]
		};

		public TradingSimulatorWithSourceVendor() : base()
		{
			// With a holder present, level 1 Forex quotes update cross prices in SendLevel1.
			this.crossRatesHolder = new CrossRatesHolder();
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			// The base connection must succeed first; its failure result is returned unchanged.
			var result = base.Connect(connectRequestParameters);
			if (result.State != ConnectionState.Connected)
				return result;

			if(connectRequestParameters.ConnectionSettings.GetItemByName(Strings.Vendor) is SettingItemObject itemObject)
			{
				_tradeServerVendor = itemObject.Value as Vendor;
			}

			if(_tradeServerVendor == null)
				return ConnectionResult.CreateFail(Strings.VendorNotFound);

			// The handler is attached only after a source vendor is found, and Disconnect detaches
			// it before disconnecting that vendor.
			_tradeServerVendor.NewMessage += OnMessageReceived;
			SnapshotData snapshot = CreateSnapshot(connectRequestParameters.CancellationToken);
			dataSource.Reload(snapshot);

			return ConnectionResult.CreateSuccess(Strings.VendorConnected);
		}

		public override void Disconnect()
		{
			if (_tradeServerVendor != null)
				_tradeServerVendor.NewMessage -= OnMessageReceived;
			_tradeServerVendor?.Disconnect();
			base.Disconnect();
		}

		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellationToken) => _tradeServerVendor.GetHistoryMetadata(cancellationToken);

		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => _tradeServerVendor.LoadHistory(requestParameters);

		/// <summary>
		/// Generators report quotes through PushNewMessageQuote, so they share the buffer with
		/// vendor messages.
		/// </summary>
		protected override QuoteGeneratorFromExternalSource CreateQuoteGenerator(MessageSymbol cachedInst) => new QuoteGeneratorViaVendor(_tradeServerVendor, cachedInst, PushNewMessageQuote, PushNewDom);

		private void OnMessageReceived(object sender, VendorEventArgs e)
		{
			if(e.Message is MessageQuote messageQuote)
			{
				PushNewMessageQuote(messageQuote);
			}
			else
			{
				this.PushMessage(e.Message);
			}
		}

		private SnapshotData CreateSnapshot(CancellationToken cancellationToken)
		{
			IList<MessageExchange> exchanges = _tradeServerVendor.GetExchanges(cancellationToken);
			IList<MessageAsset> internalAssets = _tradeServerVendor.GetAssets(cancellationToken);
			IList<MessageSymbol> internalSymbols = _tradeServerVendor.GetSymbols(cancellationToken);
			IList<MessageOptionSerie> availableOptions = _tradeServerVendor.GetAllOptionSeries(cancellationToken);
			IList<MessageSessionsContainer> containers = _tradeServerVendor.GetSessions(cancellationToken);

			HashSet<MessageAsset> assets = new();
			HashSet<MessageExchange> excanges = new();
			List<DayBar> dayBars = new();

			foreach (MessageSymbol cachedInst in internalSymbols)
			{
				// Every source symbol is forced to position netting.
				cachedInst.NettingType = NettingType.Position;
				if (cachedInst.QuotingCurrencyAssetID != null)
				{
					// FirstOrDefault can add null when the exchange is missing; a missing asset is skipped. Since
					// these are sets, repeated currencies or exchanges are kept only once.
					MessageAsset quotingAsset = internalAssets.FirstOrDefault(l => l.Id == cachedInst.QuotingCurrencyAssetID);
					if (quotingAsset != null)
						assets.Add(quotingAsset);
				}
				excanges.Add(exchanges.FirstOrDefault(l => l.Id == cachedInst.ExchangeId));
				dayBars.Add(new DayBar(cachedInst.Id, Core.Instance.TimeUtils.DateTimeUtcNow));
			}

			List<MessageAccount> accounts = new();

			// One account per distinct quoting-currency asset, each starting with a balance of
			// 1000 in that asset.
			foreach (MessageAsset asset in assets)
			{
				string name = Strings.Account + asset.Name + Strings.Account2;
				var acc = new MessageAccount()
				{
					AccountId = name,
					AccountName = name,
					AssetId = asset.Id,
					Balance = 1000,
				};
				accounts.Add(acc);
			}

			// No crypto accounts or balances are created.
			return SnapshotData.Create(internalSymbols, assets, excanges, dayBars, accounts, Array.Empty<MessageCryptoAccount>(), Array.Empty<MessageCryptoAssetBalances>(),availableOptions,containers);
		}
	}
}
