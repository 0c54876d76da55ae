/*
 * Builds the vendor's symbol catalogue for the platform from two sources: entries in
 * symbolSearchFileWrapper, used for search and type detection, and contract metadata that
 * RequestContractMetadata resolves from the server. RequestContractMetadata blocks on a waiter
 * keyed by request id and caches each result by symbol and by contract id. GetSymbols,
 * GetNonFixedSymbol and GetFutureContracts all read through that cache. GetOptionSeries and
 * GetStrikes send their own information requests through the same requestId counter, requestsCache
 * and SendMessage path. The two FillMsgSymbolInfo overloads turn either source into a
 * MessageSymbolInfo, with GetSymbolType and IsSpread choosing the classification.
 */
namespace QUAREVIAVendor
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using System.Threading.Tasks;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;
	using System.Collections.Concurrent;
	using System.Text.RegularExpressions;

	public sealed partial class QUAREVIAVendor : Vendor
	{
		/// <summary>
		/// Resolves a fixed list of roots in parallel and returns the symbols that resolve fully. A
		/// root that fails, times out, or has no matching search-file entry is left out.
		/// </summary>
		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			// Parallel.ForEach fills this plain list from many threads, so every Add happens under
			// the lock below. The order of the result follows completion order, not the order of
			// the list.
			var result = new List<MessageSymbol>();
			// Cancelling the token makes Parallel.ForEach stop starting new items and throw
			// OperationCanceledException out of this method.
			Parallel.ForEach(
				[
					"F.US.M6A", "F.US.M6B", "F.US.M2K", "F.US.MES", "F.US.MNQ", "F.US.M6E", "F.US.MJY", "F.US.GMCD",
					"F.US.EEU", "F.US.DA6", "F.US.BP6", "F.US.CA6", "F.US.EU6", "F.US.JY6", "F.US.NE6", "F.US.SF6",
					"F.US.NKD", "F.US.GF", "F.US.GLE", "F.US.EP", "F.US.ENQ", "F.US.RTY", "F.US.ZME", "F.US.MYM", "F.US.YM",
					"F.US.USA", "F.US.ZCE", "F.US.FVA", "F.US.TYA", "F.US.ZSE", "F.US.TUA", "F.US.ZWA", "F.US.ZLE", "F.US.Z2YY",
					"F.US.Z5YY", "F.US.Z10Y", "F.US.Z30Y",
					// Energy and Metals
					"F.US.HOE", "F.US.CLE", "F.US.MCLE", "F.US.NGE", "F.US.NQM", "F.US.NQG", "F.US.GCE", "F.US.MGC",
					"F.US.CPE", "F.US.SIE",
					// Additional
					"F.US.DB", "F.US.DD", "F.US.DG", "F.US.DL", "F.US.DSX", "F.US.DTX", "F.US.FBTP", "F.US.FDXM", "F.US.FDXS",
					"F.US.FGBX", "F.US.FOAT", "F.US.FSXE", "F.US.FVS", "F.US.FXXP",
				],
				new ParallelOptions() { CancellationToken = token },
				(s) =>
				{
					// Items already scheduled when cancellation arrives return early here and skip
					// the blocking server round trip.
					if (token.IsCancellationRequested)
					{
						return;
					}

					try
					{
						// Each root is resolved with "?1" appended. The returned ContractSymbol
						// then becomes the id looked up in the search file.
						var metadata = RequestContractMetadata(s + "?1");
						if (metadata is null)
						{
							return;
						}

						// GetNonFixedSymbol returns null unless the resolved ContractSymbol equals
						// some QUAREVIAFullSymbol in the search file, so roots without such an
						// entry are dropped.
						var symbol = GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = metadata.ContractSymbol, });
						if (symbol is null)
						{
							return;
						}

						lock (result)
						{
							result.Add(symbol);
						}
					}
					catch (Exception ex)
					{
						// Only the message is logged, and the other symbols continue, so one
						// failing root does not abort the whole list.
						Core.Instance.Loggers.Log(ex.Message);
					}
				});

			return result;
		}

		/// <summary>
		/// Searches only the local search file and sends nothing to the server.
		/// </summary>
		public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
		{
			var exchangeFilteredSymbols =
				symbolSearchFileWrapper
					.SymbolSearchInfos
					.Where(sInfo => requestParameters.ExchangeIds.Contains(sInfo.ExchangeName));

			// Options are removed because the search-file overload of FillMsgSymbolInfo throws for
			// them. Null is removed because it marks unclassified entries.
			var symbolTypes = requestParameters.SymbolTypes.Except([SymbolType.Option, SymbolType.Null]);

			// The type filter is evaluated once into an array. The name filter is a
			// case-insensitive substring match on the short symbol, so "es" matches "MES".
			var justSearchQuery = exchangeFilteredSymbols
					.Where(sInfo => symbolTypes.Contains(GetSymbolType(sInfo.Type, sInfo.SubType)))
					.ToArray()
					.Where(sInfo => sInfo.QUAREVIAShortSymbol.Contains(requestParameters.FilterName, StringComparison.InvariantCultureIgnoreCase));

			if (!showExpiredSymbols)
			{
				// Entries with no expiration date are kept. Dated entries stay only if they have
				// not yet expired in UTC.
				justSearchQuery = justSearchQuery.Where(sInfo => !sInfo.ExpirationDate.HasValue || sInfo.ExpirationDate.Value >= DateTime.UtcNow);
			}

			return justSearchQuery.Select(s =>
			{
				// The result id is the full symbol, which is the value GetNonFixedSymbol later
				// looks up.
				MessageSymbolInfo symbolInfo = new (s.QUAREVIAFullSymbol);
				FillMsgSymbolInfo(symbolInfo, s);
				return symbolInfo;
			}).ToList();
		}

		/// <summary>
		/// Builds a full symbol only when the id is present in the search file and also resolves on
		/// the server. Otherwise it returns null.
		/// </summary>
		public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
		{
			var symbolSearchInfoFtp = symbolSearchFileWrapper.SymbolSearchInfos.FirstOrDefault(x => x.QUAREVIAFullSymbol == requestParameters.SymbolId);
			if (symbolSearchInfoFtp is null)
			{
				return null;
			}

			var contractMetadata = RequestContractMetadata(requestParameters.SymbolId);
			if (contractMetadata is null)
			{
				return null;
			}

			// The classification comes from the search-file type and subtype, not from the server
			// metadata.
			var symbolType = GetSymbolType(symbolSearchInfoFtp.Type, symbolSearchInfoFtp.SubType);

			// Prices move per tick, with a single tick size and value pair taken from the
			// metadata. Only Forex symbols use lot volume.
			MessageSymbol result = new MessageSymbol(contractMetadata.ContractSymbol)
			{
				QuotingCurrencyAssetID = contractMetadata.Currency,
				ProductAssetId = contractMetadata.ForeignCurrency,
				VariableTickList = [new(contractMetadata.TickSize, contractMetadata.TickValue)],
				QuotingType = SymbolQuotingType.PerTick,
				VolumeType = symbolType == SymbolType.Forex
					? SymbolVolumeType.Lot
					: SymbolVolumeType.Currency,
				QuoteDelay = TimeSpan.FromMilliseconds(contractMetadata.MarketDataDelay),

				SessionsContainerId = contractMetadata.SessionInfoId.ToString(),
			};
			// The exchange and spread flag also come from the search-file entry.
			FillMsgSymbolInfo(result, contractMetadata, symbolType, symbolSearchInfoFtp.ExchangeName, IsSpread(symbolSearchInfoFtp.Type, symbolSearchInfoFtp.SubType));
			if (symbolType is SymbolType.Future or SymbolType.Option)
			{
				// Only futures and options get a maturity date, parsed from the metadata's
				// month-year string.
				result.MaturityDate = GetMaturityDate(contractMetadata.MaturityMonthYear);
			}

			result.SymbolAdditionalInfo =
			[
				new()
				{
					GroupInfo = KEY_GENERAL_GROUP, Id = "CfiCode", NameKey = "CFI code", DataType = ComparingType.String,
					Value = contractMetadata.CfiCode, SortIndex = 100,
				},
				new()
				{
					GroupInfo = KEY_GENERAL_GROUP, Id = "CfiCode", NameKey = "ISIN", DataType = ComparingType.String,
					Value = contractMetadata.Isin, SortIndex = 110,
				},
			];

			// Sets up session info for the same SessionInfoId that the symbol references through
			// SessionsContainerId.
			CreateSessionInfo(contractMetadata.SessionInfoId);
			return result;
		}

		/// <summary>
		/// Walks consecutive contracts of a root by requesting root?1, root?2 and so on, up to
		/// root?99, and stops at the first one that does not resolve.
		/// </summary>
		public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
		{
			var result = new List<MessageSymbolInfo>();
			for (int i = 1; i < 100; i++)
			{
				var contractMetadata = RequestContractMetadata($"{requestParameters.Root}?{i}");
				if (contractMetadata is null)
				{
					break;
				}

				MessageSymbolInfo symbolInfo = new (contractMetadata.ContractSymbol);
				// Every contract here is treated as a non-spread future on the exchange given in
				// the request.
				FillMsgSymbolInfo(symbolInfo, contractMetadata, SymbolType.Future, requestParameters.ExchangeId);

				result.Add(symbolInfo);
			}

			return result;
		}

		/// <summary>
		/// Returns an empty list if the underlier cannot be resolved or the maturity list does not
		/// arrive within 30 seconds.
		/// </summary>
		public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
		{
			var result = new List<MessageOptionSerie>();

			var underlyingContractMetadata = RequestContractMetadata(requestParameters.UnderlierId);
			if (underlyingContractMetadata is null)
			{
				return result;
			}

			// Interlocked.Increment gives each concurrent request a distinct id. The waiter is
			// stored under that id before sending, so it is already in the cache when a reply
			// carrying the id comes back.
			var reqId = Interlocked.Increment(ref requestId);
			var responseWaiter = new ResponseWaiter<Metadata2.OptionMaturityListReport>(reqId);
			requestsCache[reqId] = responseWaiter;

			WebAPI2.InformationRequest request = new()
			{
				Id = (uint)reqId, OptionMaturityListRequest = new Metadata2.OptionMaturityListRequest
				{
					UnderlyingContractId = underlyingContractMetadata.ContractId,
				}
			};

			WebAPI2.ClientMsg message = new();
			message.InformationRequests.Add(request);
			SendMessage(message);

			// The boolean result is not checked here. A timeout leaves Response null, which the
			// next check turns into an empty list.
			responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30));
			var report = responseWaiter.Response;
			if (report is null)
			{
				return result;
			}

			foreach (var item in report.OptionMaturities)
			{
				result
					.Add(new()
					{
						Id = item.Id,
						Name = item.Name,
						UnderlierId = underlyingContractMetadata.ContractSymbol,
						ExpirationDate = baseTime.AddMilliseconds(item.LastTradingDate),
					});
			}

			return result;
		}

		public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
		{
			var result = new List<MessageSymbolInfo>();

			var reqId = Interlocked.Increment(ref requestId);
			// Response starts as an empty list rather than null. The loop below flattens the
			// instruments from every report the list holds.
			var responseWaiter = new ResponseWaiter<List<Metadata2.InstrumentGroupReport>>(reqId) { Response = [] };
			requestsCache[reqId] = responseWaiter;

			WebAPI2.InformationRequest request = new()
			{
				Id = (uint)reqId, InstrumentGroupRequest = new Metadata2.InstrumentGroupRequest
				{
					InstrumentGroupId = requestParameters.SerieId,
				}
			};

			WebAPI2.ClientMsg message = new();
			message.InformationRequests.Add(request);
			SendMessage(message);

			// A timeout returns an empty list even if some reports already arrived.
			if (!responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30)))
			{
				return result;
			}

			if (responseWaiter.Response is null)
			{
				return result;
			}

			foreach (var instrumentGroupItem in responseWaiter.Response.SelectMany(x => x.Instruments))
			{
				MessageSymbolInfo symbolInfo = new(instrumentGroupItem.ContractMetadata.ContractSymbol);
				// No exchange is set for strikes. Option type is taken from the first letter of
				// the contract symbol.
				FillMsgSymbolInfo(symbolInfo, instrumentGroupItem.ContractMetadata, SymbolType.Option, null);
				// Caching each strike's metadata under its symbol and its contract id lets later
				// RequestContractMetadata calls for these options skip the server round trip.
				contractsMetadataCache[symbolInfo.Id] = instrumentGroupItem.ContractMetadata;
				contractsMetadataCacheByContractId[instrumentGroupItem.ContractMetadata.ContractId] = instrumentGroupItem.ContractMetadata;
				optionsMetadataCache[symbolInfo.Id] = instrumentGroupItem.ContractMetadata;
				result.Add(symbolInfo);
			}

			return result;
		}

		/// <summary>
		/// Request symbol metadata from the server
		/// </summary>
		/// <param name="symbol">QUAREVIA symbol</param>
		/// <returns>Symbol metadata</returns>
		private Metadata2.ContractMetadata RequestContractMetadata(string symbol)
		{
			// Cache hits return at once, including cached nulls. A lookup that failed or timed out
			// is stored as null and is not requested again.
			if (!contractsMetadataCache.TryGetValue(symbol, out var contractMetadata))
			{
				var reqId = Interlocked.Increment(ref requestId);
				var responseWaiter = new ResponseWaiter<Metadata2.ContractMetadata>(reqId);
				requestsCache[reqId] = responseWaiter;

				WebAPI2.InformationRequest request = new()
				{
					Id = (uint)reqId, SymbolResolutionRequest = new Metadata2.SymbolResolutionRequest
					{
						Symbol = symbol,
					}
				};

				WebAPI2.ClientMsg message = new();
				message.InformationRequests.Add(request);
				SendMessage(message);

				// The boolean result is not checked. On timeout the waiter's Response is still
				// null, and that null is what gets cached.
				responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30));

				contractsMetadataCache[symbol] = contractMetadata = responseWaiter.Response;
				if (contractMetadata is not null)
				{
					contractsMetadataCacheByContractId[contractMetadata.ContractId] = contractMetadata;
					// When the server returns a different canonical symbol, the metadata is also
					// stored under that symbol. For example, a lookup of "F.US.MES?1" makes later
					// lookups by the returned contract symbol hit the cache too.
					if (!string.IsNullOrEmpty(contractMetadata.ContractSymbol)
					    && symbol != contractMetadata.ContractSymbol)
					{
						contractsMetadataCache[contractMetadata.ContractSymbol] = contractMetadata;
					}
				}
			}

			return contractMetadata;
		}

		/// <summary>
		/// Fills a symbol info from server metadata. Futures get root, expiration and a spread or
		/// active flag, options get underlier, series, strike and type, and other types only get
		/// options enabled.
		/// </summary>
		private void FillMsgSymbolInfo(MessageSymbolInfo messageSymbolInfo, Metadata2.ContractMetadata contractMetadata, SymbolType symbolType, string exchangeId, bool isSpread = false)
		{
			messageSymbolInfo.SymbolType = symbolType;
			messageSymbolInfo.ExchangeId = exchangeId;
			messageSymbolInfo.Name = contractMetadata.Title;
			messageSymbolInfo.Description = contractMetadata.Description;
			// Forex history is built from bids. Every other type uses last trades.
			messageSymbolInfo.HistoryType = symbolType == SymbolType.Forex
				? HistoryType.Bid
				: HistoryType.Last;
			messageSymbolInfo.MinLot = contractMetadata.TradeSizeIncrement.ToDouble();
			messageSymbolInfo.AvailableFutures = AvailableDerivatives.None;
			messageSymbolInfo.AvailableOptions = AvailableDerivatives.None;
			if (symbolType == SymbolType.Future)
			{
				messageSymbolInfo.Root = contractMetadata.ShortInstrumentGroupName;
				// For futures, expiration and last trading date are the same instant: baseTime
				// plus the metadata's millisecond offset.
				messageSymbolInfo.ExpirationDate = messageSymbolInfo.LastTradingDate = baseTime.AddMilliseconds(contractMetadata.LastTradingDate);
				messageSymbolInfo.AvailableOptions = AvailableDerivatives.Alone;
				if (isSpread)
				{
					messageSymbolInfo.FutureContractType = FutureContractType.Spread;
					CorrecRootNameForSpreadUnderlier(messageSymbolInfo);
				}
				else
				{
					messageSymbolInfo.FutureContractType = FutureContractType.Active;
				}
			}
			else if (symbolType == SymbolType.Option)
			{
				messageSymbolInfo.UnderlierId = contractMetadata.UnderlyingContractSymbol;
				messageSymbolInfo.OptionSerieId = contractMetadata.OptionMaturityId;
				messageSymbolInfo.ExpirationDate = messageSymbolInfo.LastTradingDate = baseTime.AddMilliseconds(contractMetadata.LastTradingDate);
				messageSymbolInfo.StrikePrice = contractMetadata.StrikePrice;
				// The option type comes only from the first character of the contract symbol: 'C'
				// gives Call, and any other character gives Put.
				messageSymbolInfo.OptionType = contractMetadata.ContractSymbol[0] == 'C'
					? OptionType.Call
					: OptionType.Put;
			}
			else
			{
				messageSymbolInfo.AvailableOptions = AvailableDerivatives.Alone;
			}
		}

		/// <summary>
		/// Fills a symbol info from a search-file entry alone. Options are rejected because the
		/// entry has no underlier, strike or series data.
		/// </summary>
		private static void FillMsgSymbolInfo(MessageSymbolInfo messageSymbolInfo, SymbolSearchInfoFtp symbolSearchInfoFtp)
		{
			var symbolType = GetSymbolType(symbolSearchInfoFtp.Type, symbolSearchInfoFtp.SubType);
			if (symbolType == SymbolType.Option)
			{
				throw new Exception("Not enough data for options");
			}

			messageSymbolInfo.SymbolType = symbolType;
			messageSymbolInfo.ExchangeId = symbolSearchInfoFtp.ExchangeName;
			messageSymbolInfo.Name = symbolSearchInfoFtp.QUAREVIAShortSymbol;
			messageSymbolInfo.Description = symbolSearchInfoFtp.Description;
			messageSymbolInfo.HistoryType = symbolType == SymbolType.Forex
				? HistoryType.Bid
				: HistoryType.Last;
			messageSymbolInfo.AvailableFutures = AvailableDerivatives.None;
			messageSymbolInfo.AvailableOptions = AvailableDerivatives.None;
			if (symbolType == SymbolType.Future)
			{
				// The search-file Series is used as the futures root. Expiration is set only when
				// the entry carries a date.
				messageSymbolInfo.Root = symbolSearchInfoFtp.Series;
				if (symbolSearchInfoFtp.ExpirationDate.HasValue)
				{
					messageSymbolInfo.ExpirationDate = symbolSearchInfoFtp.ExpirationDate.Value;
				}

				messageSymbolInfo.AvailableOptions = AvailableDerivatives.Alone;
				if (IsSpread(symbolSearchInfoFtp.Type, symbolSearchInfoFtp.SubType))
				{
					messageSymbolInfo.FutureContractType = FutureContractType.Spread;
					CorrecRootNameForSpreadUnderlier(messageSymbolInfo);
				}
				else
				{
					messageSymbolInfo.FutureContractType = FutureContractType.Active;
				}
			}
			else if (symbolType != SymbolType.Option)
			{
				messageSymbolInfo.AvailableOptions = AvailableDerivatives.Alone;
			}
		}

		/// <summary>
		/// Parses a month code and a two-digit year from the regex groups "month" and "year". A
		/// non-matching string gives DateTime with zero ticks.
		/// </summary>
		private static DateTime GetMaturityDate(string str)
		{
			var emptyDate = new DateTime(0, DateTimeKind.Utc);
			var match = parceMaturityDateRegex.Match(str);
			if (!match.Success)
			{
				return emptyDate;
			}

			// The year is the current UTC year rounded down to its century, plus the parsed
			// digits. With a century base of 2000 and digits "07", the year is 2007.
			var year = Core.Instance.TimeUtils.DateTimeUtcNow.Year - Core.Instance.TimeUtils.DateTimeUtcNow.Year % 100
			           + int.Parse(match.Groups["year"].Value);

			var monthCode = GetFutureMonthCode(match.Groups["month"].Value);
			// The result is the first day of the coded month.
			return new DateTime(year, monthCode, 1);
		}

		private static int GetFutureMonthCode(string code)
		{
			// Maps the standard futures month letters F through Z to months 1 to 12. Any other
			// string gives 0.
			return code switch
			{
				"F" => 1,
				"G" => 2,
				"H" => 3,
				"J" => 4,
				"K" => 5,
				"M" => 6,
				"N" => 7,
				"Q" => 8,
				"U" => 9,
				"V" => 10,
				"X" => 11,
				"Z" => 12,
				_ => 0,
			};
		}

		/// <summary>
		/// Only type "Future" can be a spread. These six subtypes are the non-plain futures
		/// subtypes that GetSymbolType also maps to Future.
		/// </summary>
		private static bool IsSpread(string type, string subType)
		{
			if (type != "Future")
			{
				return false;
			}

			return subType == "Miscellaneous Spread" ||
			       subType == "Calendar Spread" ||
			       subType == "Futures Inter Commodity Spread" ||
			       subType == "Reduced Tick Inter-Commodity Spread" ||
			       subType == "Reduced Tick Calendar Spread" ||
			       subType == "Reverse Calendar Spread";
		}

		/// <summary>
		/// Trims the root only when its last character is a digit, and then removes two characters,
		/// so "ABC12" becomes "ABC".
		/// </summary>
		private static void CorrecRootNameForSpreadUnderlier(MessageSymbolInfo messageSymbolInfo)
		{
			if (!string.IsNullOrEmpty(messageSymbolInfo.Root) && char.IsDigit(messageSymbolInfo.Root.Last()))
			{
				messageSymbolInfo.Root = messageSymbolInfo.Root[..^2];
			}
		}

		/// <summary>
		/// Maps a search-file type and subtype pair to a platform symbol type. Any pair not listed
		/// here, and every "Strategy" entry, gives SymbolType.Null, which SearchSymbols filters
		/// out.
		/// </summary>
		internal static SymbolType GetSymbolType(string type, string subType)
		{
			switch (type)
			{
				// The same subtype can map differently depending on the type. "Basis Swap" is
				// Warrant under both CashVol and Cash, while "Sovereign Debt" is Equity under Cash
				// but Bond under Bond.
				case "CashVol":
					switch (subType)
					{
						case "Foreign Exchange":
							return SymbolType.Forex;
						case "Cash":
						case "US Treasury":
							return SymbolType.CFD;
						case "Index":
						case "Petroleum":
						case "Interest rate":
						case "Key Rate":
						case "Interest Rate Swap":
						case "Interest Rate Option":
							return SymbolType.Index;
						case "Crypto Currency":
							return SymbolType.Crypto;
						case "Government bond cash":
							return SymbolType.Bond;
						case "Currency Forward":
						case "Future-Forward":
							return SymbolType.Swap;
						case "Basis Swap":
							return SymbolType.Warrant;
					}

					break;

				case "Cash":
					switch (subType)
					{
						case "Index":
						case "Cash":
						case "Volatility":
						case "Economic":
						case "Key Rate":
						case "Volume":
						case "Reported Numbers":
						case "Petroleum":
						case "Fed Funds":
						case "Repo Rate":
						case "Interest Rate Swap":
						case "Interest rate":
						case "Forward Rate Agreement":
						case "Interest Rate Option":
							return SymbolType.Index;
						case "Currency Forward":
						case "Future-Forward":
							return SymbolType.Swap;
						case "Foreign Exchange":
							return SymbolType.Forex;
						case "US Treasury":
							return SymbolType.CFD;
						case "Floor":
						case "Basis Swap":
						case "Swaption":
						case "Cap":
						case "Banker's Acceptance":
							return SymbolType.Warrant;
						case "Sovereign Debt":
							return SymbolType.Equity;
						case "Government bond":
							return SymbolType.Bond;
					}

					break;
				case "Equity":
					switch (subType)
					{
						case "Stock":
						case "Depository Receipt":
						case "Equity":
							return SymbolType.Stock;
						case "Other":
						case "ETF: Equity":
						case "ETF: Commodity":
						case "ETF: Fixed Income":
						case "ETF: Asset Allocation":
							return SymbolType.Other;
					}

					break;
				case "Future":
					switch (subType)
					{
						case "Future":
						case "Miscellaneous Spread":
						case "Calendar Spread":
						case "Futures Inter Commodity Spread":
						case "Reduced Tick Inter-Commodity Spread":
						case "Reduced Tick Calendar Spread":
						case "Reverse Calendar Spread":
							return SymbolType.Future;
					}

					break;
				// Call and Put entries are options whatever their subtype.
				case "Call":
				case "Put":
					return SymbolType.Option;
				case "Bond":
					if (subType == "US Treasury" || subType == "MBS" || subType == "Government bond" || subType == "Sovereign Debt")
					{
						return SymbolType.Bond;
					}

					break;
				// Every Study subtype listed here, including the bond subtypes, is classified as
				// Index.
				case "Study":
					switch (subType)
					{
						case "Index":
						case "Economic":
						case "Petroleum":
							return SymbolType.Index;
						case "Government bond":
						case "Sovereign Debt":
							return SymbolType.Index;
					}

					break;
				case "Strategy":
				default:
					return SymbolType.Null;
			}

			return SymbolType.Null;
		}
	}
}
