/*
 * Connects the trading platform to a remote time-series data service and exposes its databases as
 * exchanges, its datasets as symbols and its rows as daily or longer bars. Connect stores the API
 * token that every later request uses, and proves it with a one-item database request. Symbols are
 * named "dataset@database": GetInstrumentMessageFronResponceType builds that form, and
 * ParseFullSymbol splits it again before instrument and history requests. LoadHistory locates the
 * OHLC columns by header name through IsValidData, then turns each row into a bar with GetBarData.
 */
namespace QuandlVendor
{
	using System;
	using System.Collections.Generic;
	using System.Globalization;
	using System.Linq;
	using System.Net.NetworkInformation;
	using System.Threading;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;

	public sealed class QuandlVendor : Vendor
	{
		#region const variables

		private const string VENDOR_NAME = "Quandl";
		private const char EXCHANGE_SEPARATOR = '@';
		private const string LOGIN_PARAMETER_TOKEN = "Token";
		private const string DEFAULT_ASSET = "USD";

		#endregion

		#region variables
		/// <summary>
		/// Set by Connect and read by every later request; if the settings hold no token item, the
		/// value from an earlier connection is kept.
		/// </summary>
		private string apiKey;
		private readonly PingMeter pingMeter;
		#endregion

		#region static
		/// <summary>
		/// Describes the vendor to the platform: one default offline connection with a registration
		/// link, and one password setting stored under the "Token" name that Connect reads back.
		/// </summary>
		public static VendorMetaData GetVendorMetaData()
		{
			return new VendorMetaData
			{
				VendorName = VENDOR_NAME,
				GetDefaultConnections = () => new List<ConnectionInfo>
				{
					CreateDefaultConnectionInfo(typeof(QuandlVendor).Assembly, VENDOR_NAME, VENDOR_NAME, "quandl.svg", null, false, ConnectionState.Offline, null, new List<ConnectionInfoLink>
					{
						new ConnectionInfoLink
						{
							Text = "Register account",
							URL = "https://www.quandl.com/sign-up-modal?defaultModal=showSignUp",
						},
					})
				},
				GetConnectionParameters = () => new List<SettingItem>()
				{
					new SettingItemGroup("ConnectionGroup", new List<SettingItem>
					{
						new SettingItemPassword(LOGIN_PARAMETER_TOKEN, new PasswordHolder("", true))
					})
				}
			};
		}
		#endregion
		public QuandlVendor()
		{
			this.pingMeter = new PingMeter(VENDOR_NAME, "https://www.quandl.com");
		}

		/// <summary>
		/// The licence check runs first, then the network and token checks, so each failure returns
		/// its own message before any request is sent.
		/// </summary>
		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			this.CheckLicenceMultiAssetVendor();

			if (!NetworkInterface.GetIsNetworkAvailable())
				return ConnectionResult.CreateFail(loc._("Network unavailable"), null);

			var item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_TOKEN);
			if (item != null)
				this.apiKey = ((PasswordHolder)item.Value).Password;

			if (string.IsNullOrEmpty(this.apiKey))
				return ConnectionResult.CreateFail(loc._("Token is empty"), null);

			try
			{
				// Requesting page 1 with one item is only a probe of the token; the response body
				// is not used beyond the null check.
				var resultBase = QuandlAPIClient.SendRequest<DataBasesContainer>(QuandlAPIClient.GetDatabasesForPage(this.apiKey, 1, 1), connectRequestParameters.CancellationToken);
				if (resultBase == null)
					return ConnectionResult.CreateFail(loc._("Unknown error while connect"), null);
			}
			catch (Exception ex)
			{
				// The inner exception's message is preferred because it usually holds the
				// underlying network or HTTP error.
				return ConnectionResult.CreateFail(ex.InnerException?.Message ?? ex.Message, null);
			}

			return ConnectionResult.CreateSuccess("");
		}

		/// <summary>
		/// A null time from the meter means the host could not be reached, which is reported as a
		/// disconnected state rather than as a zero ping.
		/// </summary>
		public override PingResult Ping()
		{
			var time = pingMeter.MeasurePing();
			if (time == null)
				return PingResult.Disconnected();

			return new PingResult
			{
				PingTime = time
			};
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>
			{
				new MessageRule
				{
					Name = "Allow trading",
					Value = false
				}
			};
		}

		public override bool AllowNonFixedList => true;

		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			return new List<MessageAsset>
			{
				new MessageAsset
				{
					Id = DEFAULT_ASSET,
					Name = DEFAULT_ASSET,
					MinimumChange = 0.01,
				}
			};
		}

		/// <summary>
		/// Walks the database list page by page and turns each database code into an exchange whose
		/// id and name are both that code. It stops on cancellation, on a missing response, or on a
		/// short page.
		/// </summary>
		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			var messageExchanges = new List<MessageExchange>();
			var currentPage = 1;
			var filter = new HashSet<string>();

			while (!token.IsCancellationRequested)
			{
				var dataBasesContainer = QuandlAPIClient.SendRequest<DataBasesContainer>(QuandlAPIClient.GetDatabasesForPage(apiKey, currentPage, -1), token);
				var dataBases = dataBasesContainer?.DataBases;
				if (dataBases == null)
					break;

				foreach (var dataBase in dataBases)
				{
					if (filter.Contains(dataBase.DataBaseCode))
						continue;

					messageExchanges.Add(new MessageExchange
					{
						Id = dataBase.DataBaseCode,
						ExchangeName = dataBase.DataBaseCode,
					});
				}

				// A page with fewer than 100 entries is treated as the last one; a final page of
				// exactly 100 costs one more request, which returns the empty or null list that
				// ends the loop.
				if (dataBases.Count < 100)
					break;

				currentPage++;
			}

			return messageExchanges;
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes
			{
				SymbolTypes = new List<SymbolType> { SymbolType.Crypto }
			};
		}

		/// <summary>
		/// Fetches the dataset named by the symbol id and keeps only the entry whose database and
		/// dataset codes both match. If none match, the null message converts to a null symbol.
		/// Exceptions are logged and fall back to the base implementation.
		/// </summary>
		public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters parameters)
		{
			try
			{
				ParseFullSymbol(parameters.SymbolId, out var database, out var dataset);
				var instrumentContainer = QuandlAPIClient.SendRequest<QuandlInstrumentMsgContainer>(QuandlAPIClient.GetInstrumentRequestString(apiKey, database, dataset), CancellationToken.None);
				var instrumentMessages = instrumentContainer?.DataSets;
				if (instrumentMessages == null)
					return null;

				QuandleInstrumentMsg instrumentMessage = null;
				for (var i = 0; i < instrumentMessages.Count; i++)
				{
					if (instrumentMessages[i].DataBaseCode == database && instrumentMessages[i].DataSetCode == dataset)
					{
						instrumentMessage = instrumentMessages[i];
						break;
					}
				}

				return GetInstrumentMessageFronResponceType(instrumentMessage);
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}

			return base.GetNonFixedSymbol(parameters);
		}

		/// <summary>
		/// An empty filter returns no results without any request. With exchange ids, each one is
		/// searched separately and the results are concatenated; without them, one search runs with
		/// a null exchange.
		/// </summary>
		public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters parameters)
		{
			var messageInfos = new List<MessageSymbolInfo>();
			var token = CancellationToken.None;
			if (string.IsNullOrEmpty(parameters.FilterName))
				return messageInfos;

			var instruments = new List<QuandleInstrumentMsg>();
			if (parameters.ExchangeIds != null && parameters.ExchangeIds.Any())
			{
				foreach (var exchangeId in parameters.ExchangeIds)
				{
					if (token.IsCancellationRequested)
						return messageInfos;

					instruments.AddRange(GetFakeInstrumentMessageForExchange(parameters.FilterName, exchangeId, token));
				}
			}
			else
				instruments.AddRange(GetFakeInstrumentMessageForExchange(parameters.FilterName, null, token));

			foreach (var message in instruments)
			{
				if (token.IsCancellationRequested)
					return messageInfos;

				if (message != null)
					messageInfos.Add(GetInstrumentMessageFronResponceType(message));
			}

			return messageInfos;
		}

		/// <summary>
		/// Follows the response's next-page value until it is null, so all matching datasets are
		/// gathered. A response missing its data or meta section ends paging, and an exception is
		/// logged, so callers get whatever was collected before the failure.
		/// </summary>
		private List<QuandleInstrumentMsg> GetFakeInstrumentMessageForExchange(string filterName, string exchange, CancellationToken cancellationToken)
		{
			var quandleInstruments = new List<QuandleInstrumentMsg>();

			int? nextPage = 1;
			try
			{
				do
				{
					if (cancellationToken.IsCancellationRequested)
						return quandleInstruments;

					var containerAllDatabases = QuandlAPIClient.SendRequest<QuandlInstrumentMsgContainer>(QuandlAPIClient.GetAllDatabasesForDataset(apiKey, filterName, exchange, nextPage.Value), cancellationToken);
					if (containerAllDatabases == null || containerAllDatabases.DataSets == null || containerAllDatabases.Meta == null)
						break;

					quandleInstruments.AddRange(containerAllDatabases.DataSets);
					nextPage = containerAllDatabases.Meta.NextPage;
				} while (nextPage != null);
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}

			return quandleInstruments;
		}

		/// <summary>
		/// Only time aggregation is offered, with a one-day period and the bid, ask and last
		/// history types.
		/// </summary>
		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			var historyMetadata = new HistoryMetadata();
			var time = "Time";
			historyMetadata.AllowedAggregations = new[]
			{
				time
			};

			historyMetadata.AllowedPeriodsHistoryAggregationTime = new[]
			{
				Period.DAY1
			};

			historyMetadata.AllowedHistoryTypesHistoryAggregationTime = new[]
			{
				HistoryType.Bid, HistoryType.Ask, HistoryType.Last
			};

			return historyMetadata;
		}

		/// <summary>
		/// Any aggregation other than time yields an empty list. The history query carries the
		/// symbol's database and dataset, the requested range and the period word from GetPeriod.
		/// </summary>
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			if (!(requestParameters.Aggregation is HistoryAggregationTime aggregationTime))
				return new List<IHistoryItem>();

			ParseFullSymbol(requestParameters.SymbolId, out var database, out var dataset);
			var historyItems = new List<IHistoryItem>();
			var period = aggregationTime.Period;
			var query = QuandlAPIClient.GetHistory(this.apiKey, database, dataset, requestParameters.FromTime, requestParameters.ToTime, GetPeriod(period));

			// The invariant culture makes DateTime.Parse and double.TryParse in GetBarData read
			// the service's dot-decimal text the same way on any machine; the finally block
			// restores the caller's culture.
			var actualCulture = Thread.CurrentThread.CurrentCulture;
			Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
			try
			{
				var historyData = QuandlAPIClient.SendRequest<HistoryContainer>(query, requestParameters.CancellationToken).DataSet;
				// Column slots are 0 date, 1 open, 2 high, 3 low, 4 close, 5 volume; -1 marks a
				// column not found.
				var indexes = new int[6];
				for (var i = 0; i < indexes.Length; i++)
					indexes[i] = -1;

				if (IsValidData(historyData.ColumnNames, indexes))
				{
					for (var i = 0; i < historyData.ColumnData.Count; i++)
					{
						var item = GetBarData(historyData.ColumnData[i], indexes);
						if (item != null)
						{
							historyItems.Add(item);

							// For weekly and longer periods the bar's left time is moved back from
							// the row's date. Week subtracts seven days per multiplier, month
							// steps back one whole month length per multiplier and then adds a
							// day, and year snaps to the first day of that year in UTC.
							if (period.BasePeriod > BasePeriod.Day)
							{
								DateTime endBarDateTime1 = default;
								var endBarTime = item.TimeLeft;
								switch (period.BasePeriod)
								{
									case BasePeriod.Week:
										endBarDateTime1 = endBarTime.AddDays(-period.PeriodMultiplier * 7);
										break;
									case BasePeriod.Month:
										for (var i2 = 0; i2 < period.PeriodMultiplier; i2++)
											endBarTime = endBarTime.AddDays(-DateTime.DaysInMonth(endBarTime.Year, endBarTime.Month));
										endBarDateTime1 = endBarTime.AddDays(1);
										break;
									case BasePeriod.Year:
										endBarDateTime1 = new DateTime(endBarTime.Year, 1, 1, 0, 0, 0, DateTimeKind.Utc);
										break;
								}

								item.TicksLeft = endBarDateTime1.Ticks;
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// A failure, including an unparsable date, is shown to the user as a refusal
				// message, and the bars built before the failure are still returned.
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(ex.InnerException?.Message ?? ex.Message));
			}
			finally
			{
				Thread.CurrentThread.CurrentCulture = actualCulture;
			}

			return historyItems;
		}

		#region QuandleInstrumentMsg -> MessageSymbol

		internal static MessageSymbol GetInstrumentMessageFronResponceType(QuandleInstrumentMsg msg)
		{
			if (msg == null)
				return null;

			var fullSymbol = GetFullSymbol(msg.DataSetCode, msg.DataBaseCode);
			return new MessageSymbol(fullSymbol)
			{
				Name = fullSymbol,
				ExchangeId = msg.DataBaseCode,
				VariableTickList = new List<VariableTick>
				{
					new VariableTick(0.00001, 1)
				},
				Description = msg.Name,
				SymbolType = SymbolType.Crypto,
				HistoryType = HistoryType.Last,
				QuotingCurrencyAssetID = DEFAULT_ASSET,
			};
		}

		private static string GetFullSymbol(string symbol, string exchange)
		{
			// With no exchange the bare symbol is returned; otherwise "BTC" and "EXCH" become
			// "BTC@EXCH".
			return string.IsNullOrEmpty(exchange) ? symbol : $"{symbol}{EXCHANGE_SEPARATOR}{exchange}";
		}

		/// <summary>
		/// The reverse of GetFullSymbol: "BTC@EXCH" gives dataset "BTC" and database "EXCH". Text
		/// without a separator gives two empty strings, and parts after the second are ignored.
		/// </summary>
		private static void ParseFullSymbol(string symbol, out string database, out string dataset)
		{
			var split = symbol.Split(EXCHANGE_SEPARATOR);
			if (split.Length < 2)
			{
				database = dataset = string.Empty;
				return;
			}

			dataset = split[0];
			database = split[1];
		}
		#endregion

		/// <summary>
		/// A month multiplier of 3 maps to "quarterly" and any other month multiplier maps to
		/// "monthly"; periods below a day map to "none".
		/// </summary>
		private static string GetPeriod(Period period)
		{
			switch (period.BasePeriod)
			{
				case BasePeriod.Day:
					return "daily";
				case BasePeriod.Week:
					return "weekly";
				case BasePeriod.Month:
					return period.PeriodMultiplier == 3 ? "quarterly" : "monthly";
				case BasePeriod.Year:
					return "annual";
				default:
					return "none";
			}
		}

		/// <summary>
		/// Matches header names without regard to case and fills the slot array. Date, open, high,
		/// low and close each raise the counter, and volume is optional. If only close is missing,
		/// a "settle" column serves as close. The data is valid only when the counter reaches
		/// exactly five.
		/// </summary>
		private static bool IsValidData(List<string> columnNames, int[] indexes)
		{
			var counter = 0;
			indexes[5] = -1;
			for (var i = 0; i < columnNames.Count; i++)
			{
				var value = columnNames[i].ToLower();
				switch (value)
				{
					case "date":
						indexes[0] = i;
						counter++;
						break;
					case "open":
					case "open price":
						indexes[1] = i;
						counter++;
						break;
					case "high":
					case "high price":
						indexes[2] = i;
						counter++;
						break;
					case "low":
					case "low price":
						indexes[3] = i;
						counter++;
						break;
					case "close":
					case "last close price":
					case "close price":
						indexes[4] = i;
						counter++;
						break;
					case "volume":
					case "total trade quantity":
					case "total traded quantity":
					case "volume (btc)":
						indexes[5] = i;
						break;
				}
			}

			if (counter == 5)
				return true;

			if (indexes[4] == -1 && counter == 4)
			{
				for (var i = 0; i < columnNames.Count; i++)
				{
					var value = columnNames[i].ToString().ToLower();
					if (value == "settle")
					{
						indexes[4] = i;
						counter++;
					}
				}

				if (counter == 5)
					return true;
			}

			return false;
		}

		/// <summary>
		/// Parsing stops at the first price that is not a number, which skips that row instead of
		/// failing the whole load; an unparsable date throws and ends the load in LoadHistory.
		/// </summary>
		private static HistoryItemBar GetBarData(List<string> data, int[] indexes)
		{
			var dateTime = DateTime.Parse(data[indexes[0]].ToString());
			if (!double.TryParse(data[indexes[1]], out var open))
				return null;

			if (!double.TryParse(data[indexes[4]], out var close))
				return null;

			if (!double.TryParse(data[indexes[2]], out var high))
				return null;

			if (!double.TryParse(data[indexes[3]], out var low))
				return null;

			var volume = 0d;
			if (indexes[5] != -1)
				double.TryParse(data[indexes[5]], out volume);

			return new HistoryItemBar
			{
				TicksLeft = dateTime.Ticks,
				Open = open,
				Close = close,
				High = high,
				Low = low,
				Volume = volume
			};
		}
	}
}
