/*
 * Turns a server session-information report into trading session schedules for the platform, and
 * keeps market data subscriptions in step with the quote types the platform asks for per contract.
 * Subscribe and unsubscribe record COB, Level2 and Last interest in three maps keyed by contract
 * id, then derive the one server subscription level that covers what remains, with Level2 over COB
 * over Last. Option greeks are requested per option maturity on the first Last subscription and
 * cancelled with the same stored request id. Subscription status replies are logged, and
 * access-denied also pushes a refusal ticket.
 */
namespace QUAREVIAVendor
{
	using MarketData2;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;
	using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
	using TradingSession2;
	using WebAPI2;
	using DayOfWeek = System.DayOfWeek;
	/// <summary>
	/// QUAREVIAVendor class.
	/// </summary>
	public sealed partial class QUAREVIAVendor : Vendor
	{
		/// <summary>
		/// Uses a cached report when present; otherwise sends an information request and blocks for
		/// up to 3 seconds for the reply, returning without pushing anything on timeout. The shown
		/// code does not add a fetched report to the cache.
		/// </summary>
		private void CreateSessionInfo(int sessionId)
		{
			if (!cachedSessionInformationReport.TryGetValue(key: sessionId, out var sessionReport))
			{
				// Interlocked gives each request a unique id even across threads. The waiter is
				// registered under that id before the message is sent.
				var requestWaiter = new ResponseWaiter<SessionInformationReport>(requestId: Interlocked.Increment(location: ref requestId));
				this.requestsCache[requestWaiter.RequestId] = requestWaiter;

				var sessionRequest =
					new InformationRequest
					{
						Id = (uint)requestWaiter.RequestId,
						SessionInformationRequest = new SessionInformationRequest { SessionInfoId = sessionId }
					};

				ClientMsg message = new();
				message.InformationRequests.Add(sessionRequest);
				SendMessage(message);

				if (!requestWaiter.WaitForResponse(timeout: TimeSpan.FromSeconds(value: 3)))
				{
					return;
				}

				sessionReport = requestWaiter.Response;
			}

			if (sessionReport == null)
			{
				return;
			}

			// Milliseconds since baseTime, the same scale as the segment bounds. The first segment
			// whose inclusive range holds this instant is used, and none means nothing is pushed.
			var now = (long)(Core.Instance.TimeUtils.DateTimeUtcNow - this.baseTime).TotalMilliseconds;
			var activeSegment = sessionReport.SessionSegments.FirstOrDefault(x =>
				x.FromUtcTime <= now && x.ToUtcTime >= now);
			if (activeSegment == null)
			{
				return;
			}
			// holidays
			var holidays = activeSegment.DailyHolidays.Select(x => new HolidayInfo()
			{
				Name = x.HolidayName,
				Date = this.baseTime.AddMilliseconds(value: x.HolidayDate),
			}).ToArray();

			// Exact equality, so a holiday counts only when its converted timestamp falls exactly
			// on today's UTC midnight.
			var isHoliday = holidays.FirstOrDefault(x => x.Date == DateTime.UtcNow.Date) != null;

			// Both dictionaries share one key per distinct weekday set, so each key ends up as one
			// SessionsSet.
			var sessions = new Dictionary<int, List<Session>>();
			var daysOfWeeks = new Dictionary<int, List<DayOfWeek>>();

			foreach (var si in activeSegment.SessionSchedules)
			{
				foreach (var day in si.SessionDays)
				{
					// Hash of the sorted weekday numbers, so schedules listing the same days in
					// any order share a bucket. For example, two schedules on days 5,1,2,3,4 and
					// 1,2,3,4,5 both sort to 1..5 and merge.
					var daysKey = ((System.Collections.IStructuralEquatable)day.DaysOfWeeks.Select(x => (int)x).OrderBy(x => x).ToArray()).GetHashCode(comparer: EqualityComparer<int>.Default);

					if (!sessions.TryGetValue(key: daysKey, out var sessionsByDay))
					{
						sessions[daysKey] = sessionsByDay = [];
					}

					// Equal offsets mean no pre-market, so no empty session is added. The same
					// rule applies to the after-market check below.
					if (day.PreOpenOffset != day.OpenOffset)
					{
						sessionsByDay.Add(item: new Session(name: si.Name, startTime: day.PreOpenOffset.GetSessionTimeFromOffset(),
							endTime: day.OpenOffset.GetSessionTimeFromOffset(), type: SessionType.PreMarket, isPrimary: false));
					}

					if (day.CloseOffset != day.PostCloseOffset)
					{
						sessionsByDay.Add(item: new Session(name: si.Name, startTime: day.CloseOffset.GetSessionTimeFromOffset(),
							endTime: day.PostCloseOffset.GetSessionTimeFromOffset(), type: SessionType.AfterMarket, isPrimary: false));
					}

					// A session with this exact name is always primary. Otherwise primacy goes to
					// the longer of this regular session and an earlier regular session of the
					// same name in the bucket. Durations wrap past midnight: open 17:00 and close
					// 16:00 gives 24h - 17h + 16h = 23h.
					var setPrimary = si.Name == "Globex Night";
					try
					{
						if (!setPrimary)
						{
							var prsesesion = sessionsByDay.FirstOrDefault(s => s.Name == si.Name && s.Type == SessionType.RegularMarket);
							if (prsesesion != null)
							{
								var prsessionDuration = prsesesion.CloseTime > prsesesion.OpenTime
									? prsesesion.CloseTime - prsesesion.OpenTime
									: TimeSpan.FromHours(value: 24) - prsesesion.OpenTime + prsesesion.CloseTime;

								var currentSessionDuration = day.CloseOffset.GetSessionTimeFromOffset() > day.OpenOffset.GetSessionTimeFromOffset()
									? day.CloseOffset.GetSessionTimeFromOffset() - day.OpenOffset.GetSessionTimeFromOffset()
									: TimeSpan.FromHours(value: 24) - day.OpenOffset.GetSessionTimeFromOffset() + day.CloseOffset.GetSessionTimeFromOffset();

								// A longer new session takes primary, but the earlier one keeps
								// any primary flag it already had. A shorter or equal one makes
								// the earlier session primary. With no earlier match, the new
								// session stays non-primary.
								if (currentSessionDuration > prsessionDuration)
									setPrimary = true;
								else
									prsesesion.IsPrimary = true;
							}
						}
					}
					catch (Exception e)
					{
						// A failure here is only logged, so the regular session below is still
						// added.
						Core.Instance.Loggers.Log(e);
					}

					sessionsByDay.Add(item: new Session(name: si.Name, startTime: day.OpenOffset.GetSessionTimeFromOffset(),
						endTime: day.CloseOffset.GetSessionTimeFromOffset(), type: SessionType.RegularMarket, isPrimary: setPrimary));

					if (!daysOfWeeks.TryGetValue(key: daysKey, out var daysOfWeek))
					{
						daysOfWeeks[daysKey] = daysOfWeek = [];
					}

					// When today is a holiday, a bucket with fewer than five days gets every
					// weekday from allWeek. Duplicates this creates are removed by Distinct when
					// the sets are built.
					if (day.DaysOfWeeks.Count < 5 & isHoliday)
						daysOfWeek.AddRange(collection: this.allWeek);
					else
					daysOfWeek.AddRange(collection: day.DaysOfWeeks.Select(selector: x => (DayOfWeek)x));
				}
			}

			var sessionsSets = new List<SessionsSet>();
			foreach (var key in sessions.Keys)
			{
				sessionsSets.Add(item: new SessionsSet()
				{
					Sessions = sessions[key: key].ToArray(),
					Days = daysOfWeeks[key: key].Distinct().ToArray()
				});
			}

			var msg = new MessageSessionsContainer()
			{
				Id = sessionReport.SessionInfoId.ToString(),
				SessionsSets = sessionsSets.ToArray(),
				Holidays = holidays,
			};

			this.PushMessage(message: msg);
		}

        /// <summary>
        /// Subscribes symbol.
        /// </summary>
        /// <param name="parameters">Parameters.</param>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
            // Symbols without contract metadata are ignored.
            var isFound = this.contractsMetadataCache.TryGetValue(key: parameters.SymbolId, out var contract);
			if (!isFound)
				return;

			// Stays LevelNone when an already active subscription covers the new type, and then no
			// market data request is sent.
			var level = MarketDataSubscription.Level.LevelNone;
            uint req = 0;

			string forSubs = null;
            switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.COB:
                    // A repeated COB request returns here. With Level2 active, the book
                    // subscription already covers it, so the method returns after recording,
                    // before any request.
                    if (this.subscribeQ1SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        return;

                    this.subscribeQ1SymbolIdsByContract[key: contract.ContractId] = parameters.SymbolId;

                    if (this.subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        return;

                    level = MarketDataSubscription.Level.LevelTradesBbaVolumes;
                    break;

                case SubscribeQuoteType.Level2:
                    if (this.subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        return;

                    this.subscribeQ2SymbolIdsByContract[key: contract.ContractId] = parameters.SymbolId;
					// enableMbo picks between the two book levels, and the same choice is repeated
					// on unsubscribe.
					level = enableMbo ? MarketDataSubscription.Level.LevelMbocWithTacv : MarketDataSubscription.Level.LevelBook;
                    break;
                case SubscribeQuoteType.Last:
                    if (this.subscribeQ3SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        return;

					// Only the first Last subscription for an option on a given maturity claims
					// that maturity. forSubs then triggers the greeks request further down.
					if (this.optionsMetadataCache.ContainsKey(key: parameters.SymbolId) && !this.subscribeOptionMaturityMetadataCache.Contains(item: contract.OptionMaturityId))
					{
						this.subscribeOptionMaturityMetadataCache.Add(item: contract.OptionMaturityId);
						forSubs = contract.OptionMaturityId;
					}


					this.subscribeQ3SymbolIdsByContract[key: contract.ContractId] = parameters.SymbolId;

					if (!this.lastStorages.ContainsKey(key: parameters.SymbolId))
					{
                        // Keeps a one-minute in-memory store of trades per symbol, and it is
                        // removed on unsubscribe.
                        _ = this.lastStorages.TryAdd(key: parameters.SymbolId,
                            value: new QuotesInMemoryStorage<Last>(TimeSpan.FromMinutes(value: 1)));
                    }

                    // COB or Level2 levels already include trades, so no separate trades
                    // subscription is requested.
                    if (this.subscribeQ1SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        break;

                    if (this.subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId))
                        break;

                    level = MarketDataSubscription.Level.LevelTrades;
                    break;
            }

            if(this.subscribeQ1SymbolIdsByContract.ContainsKey(key: contract.ContractId) || this.subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId) || this.subscribeQ3SymbolIdsByContract.ContainsKey(key: contract.ContractId))
            {
                // Day-bar tracking follows the contract while any of the three quote types is
                // active.
                this.subscribeDayBarSymbolIdsByContract[key: contract.ContractId] = parameters.SymbolId;
            }
            if (level != MarketDataSubscription.Level.LevelNone)
            {
                var message = new ClientMsg();
                message.MarketDataSubscriptions.Add(new MarketDataSubscription
					{
					RequestId = (uint)Interlocked.Increment(location: ref requestId),
					ContractId = contract.ContractId,
					level = (uint)level,
					IncludePastMarketValues = true,
					IncludeTradeAttributes = true
				});
                // Blocks the calling thread for 500 ms before each subscription send.
                Thread.Sleep(millisecondsTimeout: 500);
                this.SendMessage(message);
			}
			if (serverSideCalculatedGreeks && forSubs != null)
			{
				var messageGreaks = new ClientMsg();
				// The id is stored per maturity so the cancelling request can reuse it.
				req = (uint)Interlocked.Increment(location: ref requestId);
				this.optionsSubscribeRequestIdsBySymbolId[key: forSubs] = req;
				messageGreaks.OptionCalculationRequests.Add(new OptionCalculationRequest
				{
					RequestId = req,
					request_type = (uint)2,
					OptionCalculationParameters = new OptionCalculationParameters
						{ OptionMaturityId = forSubs }
				});
				Thread.Sleep(millisecondsTimeout: 700);
				this.SendMessage(messageGreaks);
			}
		}

		/// <summary>
		/// Unsubscribes symbol.
		/// </summary>
		/// <param name="parameters">Parameters.</param>
		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			// Each case returns early if that quote type was not subscribed, so a duplicate
			// unsubscribe sends nothing.
			var isFound = this.contractsMetadataCache.TryGetValue(key: parameters.SymbolId, out var contract);
			if (!isFound)
				return;
			string forSubGreek = null;
			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.COB:
					if (!this.subscribeQ1SymbolIdsByContract.TryRemove(key: contract.ContractId, value: out _))
					{
						return;
					}

					// COB unsubscribe also drops the cached last quote for the contract.
					this.lastQuotesForSymbol.TryRemove(key: contract.ContractId, value: out _);
					break;

				case SubscribeQuoteType.Level2:
					if (!this.subscribeQ2SymbolIdsByContract.TryRemove(key: contract.ContractId, value: out _))
					{
						return;
					}

					break;

                case SubscribeQuoteType.Last:
                    if (!this.subscribeQ3SymbolIdsByContract.TryRemove(key: contract.ContractId, value: out _))
                    {
                        return;
                    }

                    // Releases the maturity only if this symbol holds it, so the greeks cancel is
                    // sent once per maturity.
                    if (this.optionsMetadataCache.ContainsKey(key: parameters.SymbolId) 
						&& this.subscribeOptionMaturityMetadataCache.Remove(item: contract.OptionMaturityId)) 
					{
						forSubGreek = contract.OptionMaturityId;
					}

					this.lastStorages.TryRemove(key: parameters.SymbolId, value: out _);
					this.lastQuoteInfos.Remove(key: parameters.SymbolId);
					break;
			}
			if (!this.subscribeQ1SymbolIdsByContract.ContainsKey(key: contract.ContractId) && !this.subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId) && !this.subscribeQ3SymbolIdsByContract.ContainsKey(key: contract.ContractId))
			{
                // Day-bar tracking ends only when no quote type is left on the contract.
                this.subscribeDayBarSymbolIdsByContract.TryRemove(key: contract.ContractId, value: out _);
            }
			// Re-derived from what is still subscribed, for example dropping Level2 while COB
			// stays yields LevelTradesBbaVolumes. With nothing left, the request carries
			// LevelNone.
			MarketDataSubscription.Level level;

			// As when subscribing, the quote level chosen here includes volumes.
			if (subscribeQ2SymbolIdsByContract.ContainsKey(key: contract.ContractId))
				level = enableMbo ? MarketDataSubscription.Level.LevelMbocWithTacv : MarketDataSubscription.Level.LevelBook;
			else if (subscribeQ1SymbolIdsByContract.ContainsKey(key: contract.ContractId))
				level = MarketDataSubscription.Level.LevelTradesBbaVolumes;
			else if (subscribeQ3SymbolIdsByContract.ContainsKey(key: contract.ContractId))
				level = MarketDataSubscription.Level.LevelTrades;
			else 
				level = MarketDataSubscription.Level.LevelNone;

            // Sent on every successful unsubscribe, unlike subscribe, which sends only when the
            // level changes.
            var message = new ClientMsg();
			message.MarketDataSubscriptions.Add(new MarketDataSubscription
			{
				RequestId = (uint)Interlocked.Increment(location: ref requestId),
				ContractId = contract.ContractId,
				level = (uint)level,
				IncludePastMarketValues = true,
				IncludeTradeAttributes = true
			});

			this.SendMessage(message);
			if (forSubGreek != null)
			{
				// Without a stored id from a greeks subscription, the method returns here without
				// a cancel.
				if (!optionsSubscribeRequestIdsBySymbolId.TryRemove(key: forSubGreek, value: out var req))
					return;

				message = new ClientMsg();
				message.OptionCalculationRequests.Add(new OptionCalculationRequest
				{
					RequestId = req,
					request_type = (uint)3,
					OptionCalculationParameters = new OptionCalculationParameters
						{ OptionMaturityId = forSubGreek }
				});

				this.SendMessage(message);
			}
			// Drops the Level2 price-to-item tracking kept for the symbol.
			if (this.existedLevel2ItemsIdsByPrice.ContainsKey(key: parameters.SymbolId))
				this.existedLevel2ItemsIdsByPrice.Remove(key: parameters.SymbolId);
		}

		/// <summary>
		/// Null is ignored, success needs no action, and codes not listed fall through silently.
		/// The four failure codes are only logged, while access-denied is logged and shown to the
		/// user as a refused deal ticket with the server text.
		/// </summary>
		private void ProcessMarketDataSubscriptionStatus(MarketDataSubscriptionStatus status)
		{
			if (status == null)
				return;

			switch ((MarketDataSubscriptionStatus.StatusCode)status.status_code)
			{
				case MarketDataSubscriptionStatus.StatusCode.StatusCodeSuccess:
					break;

				case MarketDataSubscriptionStatus.StatusCode.StatusCodeDeleted:
				case MarketDataSubscriptionStatus.StatusCode.StatusCodeDisconnected:
				case MarketDataSubscriptionStatus.StatusCode.StatusCodeFailure:
				case MarketDataSubscriptionStatus.StatusCode.StatusCodeInvalidParams:
					{
						Core.Instance.Loggers.Log(message: $"Market data subscription failed: {status.Details.text} ({status.status_code})", level: LoggingLevel.Error);
						break;
					}

				case MarketDataSubscriptionStatus.StatusCode.StatusCodeAccessDenied:
					{
						Core.Instance.Loggers.Log(message: $"Market data subscription failed: {status.Details.text} ({status.status_code})", level: LoggingLevel.Error);
						PushMessage(message: MessageDealTicket.CreateRefuseDealTicket(status.Details.text));
						break;
					}
			}
		}
	}
}
