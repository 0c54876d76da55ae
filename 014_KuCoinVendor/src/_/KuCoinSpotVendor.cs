/*
 * Connects an exchange trading vendor to the platform and keeps balances and orders in step with
 * the exchange. Connect loads balances grouped by account type, then open and filled orders for
 * spot and, when margin is enabled, for margin. OnConnected then starts a five-second balance
 * refresh and three stream subscriptions. accountBalances is shared by Connect, the stream
 * handler, the timer callback and the balance lookups; the stream and timer paths lock it.
 * PlaceOrder builds a request object from the order type and sends it through the client, and the
 * history overrides merge spot results first, then margin results.
 */
namespace 납 {
    using System;
    using System.Threading;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// The explicit members 납넎.낿 and 납냤.낿 below implement two of the listed interfaces.
    /// </summary>
    internal class KuCoinSpotVendor : 납넁, 납넎, 냬.냬냪, 납냤, 냬.냬냟 {

        private readonly 납낭 account;
        private readonly 납났 apiClient;
        private readonly ActionBufferedProcessor actionProcessor;
        /// <summary>
        /// Filled by RefreshBalances with the last price of every ticker whose symbol is known, and
        /// handed to each balance group on creation.
        /// </summary>
        private readonly CrossRateCache crossRateCache;
        /// <summary>
        /// Created disabled (due time and period of -1). OnConnected enables it and Disconnect
        /// disables it again.
        /// </summary>
        private readonly System.Threading.Timer refreshTimer;
        /// <summary>
        /// Holds one entry per account type, created on first sight in Connect or OnStreamUpdate.
        /// Each entry is built with the shared crossRateCache.
        /// </summary>
        private readonly IDictionary<냬.냬넋, 냬.냬냫> accountBalances; 

        /// <summary>
        /// Set once in the constructor. It gates margin order loading, margin history and 납냤.낿.
        /// </summary>
        private bool supportMarginTrading;
        public bool SupportMarginTrading
        {
            get
            {
                return supportMarginTrading;
            }

            private set
            {
                supportMarginTrading = value;
            }
        }

        /// <summary>
        /// Only stores dependencies and builds idle helpers. No network work happens until Connect.
        /// </summary>
        public KuCoinSpotVendor(납낭 계정정보, 납났 클라이언트, bool 증거금)
            : base(클라이언트)
        {
            this.account = 계정정보;
            this.apiClient = 클라이언트;
            this.SupportMarginTrading = 증거금;

            this.actionProcessor = new ActionBufferedProcessor();
            this.crossRateCache = new CrossRateCache();
            this.refreshTimer = new System.Threading.Timer(RefreshBalances, null, -1, -1);
            this.accountBalances = new Dictionary<냬.냬넋, 냬.냬냫>();
        }

        /// <summary>
        /// Loading stops at the first client error (fail result) or cancellation (cancelled
        /// result), checked after each call. Whatever was stored before that point stays in the
        /// dictionaries.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var 결과 = base.Connect(connectRequestParameters);
            var 토큰 = connectRequestParameters.CancellationToken;

            // Any state other than the one numbered 0 is passed back unchanged, and nothing is
            // loaded.
            if (결과.State != (ConnectionState)0)
                return 결과;

            // Runs once synchronously so crossRateCache holds ticker prices before balances are
            // grouped below. RefreshBalances logs its own errors and never throws, so Connect
            // continues either way.
            RefreshBalances(null);

            var 계정들 = apiClient.낿(토큰, out string 오류);

            if (!string.IsNullOrEmpty(오류))
                return ConnectionResult.CreateFail(오류);

            if (토큰.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(a.ai.냀());

            foreach (var 계정 in 계정들)
            {
                // Accounts of type 냃냣 are skipped. Several accounts with the same type are merged
                // into one entry.
                if (계정.Type != 냬.냬넋.냃냣)
                {
                    if (!this.accountBalances.TryGetValue(계정.Type, out var 자산들))
                        this.accountBalances[계정.Type] = 자산들 = new 냬.냬냫(계정.Type, crossRateCache);

                    자산들.낿(계정);
                }
            }

            // Stores the USD total on the account without pushing an account message during
            // connect.
            this.UpdateTotalInUsd(false);
            var 현물미체결 = apiClient.낿(냬.냬냍.냃넎, 토큰, out 오류);

            if (!string.IsNullOrEmpty(오류))
                return ConnectionResult.CreateFail(오류);

            if (토큰.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(a.ai.냀());

            // Keyed by order id, so a repeated id keeps only the last order.
            foreach (var 주문 in 현물미체결)
                this.넇냬[주문.OrderId] = this.CreateOpenOrder(주문);

            var 현물체결 = apiClient.낒(냬.냬냍.냃넎, 토큰, out 오류);

            if (!string.IsNullOrEmpty(오류))
                return ConnectionResult.CreateFail(오류);

            if (토큰.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(a.ai.냀());

            foreach (var 주문 in 현물체결)
                this.넇납[주문.OrderId] = this.CreateOpenOrder(주문);

            // Margin open and filled orders go into the same two maps as spot ones, so a spot and
            // a margin order with the same id overwrite each other.
            if (this.SupportMarginTrading)
            {
                var 마진미체결 = apiClient.낿(냬.냬냍.냃냤, 토큰, out 오류);

                if (!string.IsNullOrEmpty(오류))
                    return ConnectionResult.CreateFail(오류);

                if (토큰.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(a.ai.냀());

                foreach (var 주문 in 마진미체결)
                    this.넇냬[주문.OrderId] = this.CreateOpenOrder(주문);

                var 마진체결 = apiClient.낒(냬.냬냍.냃냤, 토큰, out 오류);

                if (!string.IsNullOrEmpty(오류))
                    return ConnectionResult.CreateFail(오류);

                if (토큰.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(a.ai.냀());

                foreach (var 주문 in 마진체결)
                    this.넇납[주문.OrderId] = this.CreateOpenOrder(주문);
            }

            return ConnectionResult.CreateSuccess(a.ai.냀());
        }

        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            // The timer fires at once and then every five seconds. The processor is started before
            // the subscriptions are made.
            this.refreshTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(5));
            this.actionProcessor.Start();

            // Three subscriptions are made; Disconnect removes all three.
            this.apiClient.낿(new 냬.냬냱(this.OnStreamUpdate));
            // Each delegate type selects a different OnStreamUpdate overload by its signature.
            this.apiClient.낿(new 냬.냬낶(this.OnStreamUpdate));
            this.apiClient.낿(new 냬.냬낾(this.OnStreamUpdate));
        }

        public override void Disconnect()
        {
            if (apiClient != null)
            {
                // Fresh delegates with the same target and method are passed to remove the
                // subscriptions made in OnConnected.
                this.apiClient.낒(new 냬.냬냱(this.OnStreamUpdate));
                this.apiClient.낒(new 냬.냬낶(this.OnStreamUpdate));
                this.apiClient.낒(new 냬.냬낾(this.OnStreamUpdate));
            }

            // Stops the timer and the processor before the base class tears down the connection.
            this.refreshTimer?.Change(-1, -1);
            this.actionProcessor?.Stop();

            base.Disconnect();
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
            => new List<MessageAccount> { account.낿() };

        /// <summary>
        /// Starts from the base assets keyed by Id; a duplicate Id from the base makes ToDictionary
        /// throw. Each balance whose currency is in 냾냒 then adds or replaces an asset under the
        /// balance's own Id.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var 자산들 = base.GetAssets(token).ToDictionary(
                asset => asset.Id, 
                asset => asset); 

            foreach (var 계정종류 in this.accountBalances.Values)
            {
                foreach (var 계정자산 in 계정종류.Balances.Values)
                    if (냾냒.TryGetValue(계정자산.Currency, out var 자산))
                        자산들[계정자산.Id] = CreateAsset(자산, 계정자산);
            }

            return 자산들.Values.ToList();
        }

        /// <summary>
        /// One balance message per currency per account type. The list is empty when no balances
        /// are loaded.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var 계정자산들 = new List<MessageCryptoAssetBalances>();

            foreach (var 계정종류 in this.accountBalances.Values)
            {
                foreach (var 계정자산 in 계정종류.Balances)
                    계정자산들.Add(this.CreateBalances(계정자산.Value));
            }

            return 계정자산들;
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Preset error, returned unchanged when the symbol is unknown or no case below builds
            // an order.
            var 결과 = TradingOperationResult.CreateError(parameters.RequestId, a.ai.낒냂());

            if (!this.낿(parameters.SymbolId, out ApiSymbol 심볼))
                return 결과;

            bool 마진여부 = false;
            // The bool variable 마진 is reused for the second flag. Each flag stays false when its
            // parameter is absent.
            if (parameters.AdditionalParameters.TryGetVisibleValue(a.ai.냿(), out bool 마진))
                마진여부 = 마진;

            bool 거래소만주문여부 = false;
            if (parameters.AdditionalParameters.TryGetVisibleValue(a.ai.냃(), out 마진))
                거래소만주문여부 = 마진;

            double? 증거금비율 = null;
            if (parameters.AdditionalParameters.TryGetVisibleValue(a.ai.냒(), out double 증거금))
                증거금비율 = 증거금;

            // Set only for the time-in-force value 6: whole seconds from now to ExpirationTime,
            // truncated by the cast. For example, 90.7 s left gives 90. A past expiry gives a
            // negative number.
            long? 자동만료주기 = parameters.TimeInForce == (TradingPlatform.BusinessLayer.TimeInForce)6 ?
                (long)(parameters.ExpirationTime - Core.Instance.TimeUtils.DateTimeUtcNow).TotalSeconds : null;

            냬.냬냦? 마진모드 = null;
            if (parameters.AdditionalParameters.TryGetVisibleValue(a.ai.냝(), out int 레버리지))
                마진모드 = (냬.냬냦)레버리지;

            // The request Comment wins. The additional parameter is used only when Comment is
            // null, and the result is null if neither exists.
            var 랜덤아이디 = parameters.Comment ?? (parameters.AdditionalParameters.TryGetVisibleValue(a.ai.냾(), out string 코멘트) ? 코멘트 : null);

            납냼 주문 = null;  

            switch (parameters.OrderTypeId)
            {
                // The case guards compare OrderTypeId to each known id. An id matching no case
                // leaves 주문 null, so the preset error is returned.
                case var _ when parameters.OrderTypeId == a.ai.낦():
                    주문 = 납냼.낿(심볼, 냬.냬냻.낿(parameters.Side), parameters.Quantity);

                    // When a remark exists, it is recorded in 넇낷 under the new order's
                    // UniqueClientOID.
                    if (랜덤아이디 != null)
                        this.넇낷[주문.UniqueClientOID] = 랜덤아이디;

                    break;

                case var _ when parameters.OrderTypeId == a.ai.냵():
                    주문 = 납냼.낿(심볼, 냬.냬냻.낿(parameters.Side), parameters.Price, parameters.Quantity, 냬.냬냻.낿(parameters.TimeInForce),
                        자동만료주기, 마진여부, 거래소만주문여부, 증거금비율);
                    break;

                case var _ when parameters.OrderTypeId == a.ai.낽() || parameters.OrderTypeId == a.ai.냚():

                    // Needs a current price from the client. If none is returned, the result
                    // becomes a localized error and 주문 stays null.
                    if (this.apiClient.낿(심볼, 냬.냬냻.낿(parameters.Side), out double 현재가))
                    {
                        냬.냬낖 stopPrice;

                        // Compares the current price with the trigger. Current 100 and trigger 95
                        // gives 냃낒; a trigger of 100 or 105 gives 냃낭.
                        if (현재가 > parameters.TriggerPrice)
                            stopPrice = 냬.냬낖.냃낒;
                        else
                            stopPrice = 냬.냬낖.냃낭;

                        // The first stop type passes TriggerPrice as its price and omits time in
                        // force and the margin options. The other passes both prices plus those
                        // options.
                        if (parameters.OrderTypeId == a.ai.낽())
                            주문 = 납냼.낿(심볼, 냬.냬냻.낿(parameters.Side), parameters.TriggerPrice,
                                parameters.Quantity, stopPrice);
                        else
                            주문 = 납냼.낿(심볼, 냬.냬냻.낿(parameters.Side), parameters.Price,
                                parameters.TriggerPrice, parameters.Quantity, stopPrice, 냬.냬냻.낿(parameters.TimeInForce),
                                    자동만료주기, 마진여부, 거래소만주문여부, 증거금비율);
                    }
                    else
                        결과 = TradingOperationResult.CreateError(parameters.RequestId, loc.@_(a.ai.낒낧(), null, a.ai.낒냲()));
                    break;
            }

            if (주문 == null)
                return 결과;

            // A margin mode of 0 is treated the same as an absent one, and the order's default is
            // left as it is.
            if (마진모드 != null && 마진모드 != 0)
                주문.MarginMode = 마진모드;

            // Remark is set even when it is null.
            주문.Remark = 랜덤아이디;
            var 응답 = this.apiClient.낿(주문, parameters.CancellationToken);

            // On success the client's order id is returned; otherwise the client's error message
            // is.
            if (응답.IsSuccess)
                결과 = TradingOperationResult.CreateSuccess(parameters.RequestId, 응답.OrderId);
            else
                결과 = TradingOperationResult.CreateError(parameters.RequestId, 응답.ErrorMessage);

            return 결과;
        }

        /// <summary>
        /// Spot trades are fetched first, then margin trades. Cancellation returns the trades
        /// collected so far. An error pushes a refuse ticket and returns null. Cancellation is
        /// checked first, so a cancelled call never returns null.
        /// </summary>
        protected override IList<MessageTrade> 낿(
            TradesHistoryRequestParameters parameters, Interval<System.DateTime> interval)
        {
            var 체결목록 = new List<MessageTrade>();
            var 토큰 = parameters.CancellationToken;

            var 거래소체결 = apiClient.낭(냬.냬냍.냃넎, interval.From, interval.To, 토큰, out string 오류);

            if (토큰.IsCancellationRequested)
                return 체결목록;

            if (!string.IsNullOrEmpty(오류))
            {
                base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                return null;
            }

            // A null list from the client is skipped rather than treated as an error.
            if (거래소체결 != null)
            {
                foreach (var 체결 in 거래소체결)
                    체결목록.Add(this.낿(체결));
            }

            if (this.SupportMarginTrading)
            {
                var 마진체결 = apiClient.낭(냬.냬냍.냃냤, interval.From, interval.To, 토큰, out 오류);

                if (토큰.IsCancellationRequested)
                    return 체결목록;

                if (!string.IsNullOrEmpty(오류))
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                    return null;
                }

                if (마진체결 != null)
                {
                    foreach (var 마진 in 마진체결)
                        체결목록.Add(this.낿(마진));
                }
            }

            return 체결목록;
        }

        /// <summary>
        /// Four fetches run in order: spot open, spot filled, margin open, margin filled. Each
        /// follows the cancellation and error rules of the trades history above, and each order
        /// goes through CreateOpenOrder.
        /// </summary>
        protected override IList<MessageOrderHistory> 낿(
            OrdersHistoryRequestParameters parameters, Interval<System.DateTime> interval)
        {
            var 주문목록 = new List<MessageOrderHistory>();
            var 토큰 = parameters.CancellationToken;

            var 거래소미체결 = apiClient.낿(냬.냬냍.냃넎, interval.From, interval.To, 토큰, out string 오류);

            if (토큰.IsCancellationRequested)
                return 주문목록;

            if (!string.IsNullOrEmpty(오류))
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                return null;
            }

            if (거래소미체결 != null)
            {
                foreach (var 주문 in 거래소미체결)
                    주문목록.Add(new MessageOrderHistory(this.CreateOpenOrder(주문)));
            }

            var 거래소체결 = apiClient.낒(냬.냬냍.냃넎, interval.From, interval.To, 토큰, out 오류);

            if (토큰.IsCancellationRequested)
                return 주문목록;

            if (!string.IsNullOrEmpty(오류))
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                return null;
            }

            if (거래소체결 != null)
            {
                foreach (var 주문 in 거래소체결)
                    주문목록.Add(new MessageOrderHistory(this.CreateOpenOrder(주문)));
            }

            if (this.SupportMarginTrading)
            {
                var 마진미체결 = apiClient.낿(냬.냬냍.냃냤, interval.From, interval.To, 토큰, out 오류);

                if (토큰.IsCancellationRequested)
                    return 주문목록;

                if (!string.IsNullOrEmpty(오류))
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                    return null;
                }

                if (마진미체결 != null)
                {
                    foreach (var 주문 in 마진미체결)
                        주문목록.Add(new MessageOrderHistory(this.CreateOpenOrder(주문)));
                }

                var 마진체결 = apiClient.낒(냬.냬냍.냃냤, interval.From, interval.To, 토큰, out 오류);

                if (토큰.IsCancellationRequested)
                    return 주문목록;

                if (!string.IsNullOrEmpty(오류))
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(오류));
                    return null;
                }

                if (마진체결 != null)
                {
                    foreach (var 주문 in 마진체결)
                        주문목록.Add(new MessageOrderHistory(this.CreateOpenOrder(주문)));
                }
            }

            return 주문목록;
        }

        /// <summary>
        /// Balance updates without an account type are dropped.
        /// </summary>
        private void OnStreamUpdate(냬.냬냹 계정자산)
        {
            if (!계정자산.AccountType.HasValue)
                return;

            var 계정타입 = 계정자산.AccountType.Value;

            lock (this.accountBalances)
            {
                if (!this.accountBalances.TryGetValue(계정타입, out var 계정종류))
                    this.accountBalances[계정타입] = 계정종류 = new 냬.냬냫(계정타입, crossRateCache);

                // Checked before 낿 changes the group, so the asset message goes out only the first
                // time a currency appears in that account type. The balance message goes out on
                // every update.
                var 있었는가 = 계정종류.Balances.ContainsKey(계정자산.Currency);

                var 계정 = 계정종류.낿(계정자산);

                if (!있었는가 && 냾냒.TryGetValue(계정.Currency, out 냬.냬낛 자산))
                    this.PushMessage(this.CreateAsset(자산, 계정));

                this.PushMessage(this.CreateBalances(계정));
            }
        }

        /// <summary>
        /// Order events are pushed to actionProcessor instead of being handled on the stream
        /// callback. The cast binds the call to the base class's 낿 rather than this class's members
        /// of the same name.
        /// </summary>
        private void OnStreamUpdate(납냚 주문)
          => this.actionProcessor.Push(() => ((KuCoinSpotVendorBase)this).낿(주문));

        private void OnStreamUpdate(StopOrderInfo 주문)
            => this.actionProcessor.Push(() => ((KuCoinSpotVendorBase)this).낿(주문));

        /// <summary>
        /// Called by the timer every five seconds and once from Connect. All exceptions are caught
        /// and logged, so the timer callback never throws.
        /// </summary>
        private void RefreshBalances(object state)
        {
            try
            {
                // Limits the ticker request to five seconds.
                var 계약가격 = new CancellationTokenSource(TimeSpan.FromSeconds(5));

                var 모든계약 = this.apiClient.낭(계약가격.Token, out string 오류);

                // On error nothing is refreshed, neither prices nor balances.
                if (!string.IsNullOrEmpty(오류))
                {
                    Core.Instance.Loggers.Log(a.ai.낒넂() + 오류, (LoggingLevel)8, a.ai.냎());
                    return;
                }

                foreach (var 계약 in 모든계약.Tickers)
                {
                    if (냾냃.TryGetValue(계약.Symbol, out var 심볼))
                    {
                        // Tickers without a last price or with an unknown symbol leave the cache
                        // unchanged.
                        if (계약.LastPrice.HasValue)
                            this.crossRateCache.ProcessPrice(심볼.BaseCurrency, 심볼.QuoteCurrency, 계약.LastPrice.Value);
                    }
                }

                // Each balance is refreshed through 낿() and re-pushed under the lock, then the
                // account total is recomputed and pushed.
                lock (this.accountBalances)
                {
                    foreach (var 계정종류 in this.accountBalances.Values)
                    {
                        foreach (var 계정잔액 in 계정종류.Balances.Values)
                        {
                            계정잔액.낿();
                            this.PushMessage(this.CreateBalances(계정잔액));
                        }
                    }
                }

                this.UpdateTotalInUsd();
            }
            catch (Exception 예외)
            {
                Core.Instance.Loggers.Log(예외, a.ai.낒냏(), (LoggingLevel)8, a.ai.냎());
            }
        }

        /// <summary>
        /// Holds maps to ReservedBalance, and Balance maps to TotalBalance.
        /// </summary>
        private MessageCryptoAssetBalances CreateBalances(납냞 계정자산)
        {
            return new MessageCryptoAssetBalances()
            {
                AccountId = this.account.Id,
                AssetId = 계정자산.Id,
                AvailableBalance = 계정자산.Available,
                TotalBalance = 계정자산.Balance,
                ReservedBalance = 계정자산.Holds,
                TotalInUSD = 계정자산.TotalInUSD,
                TotalInBTC = 계정자산.TotalInBTC
            };
        }

        private MessageAsset CreateAsset(냬.냬낛 자산, 납냞 계정자산)
        {
            // Replaces the Id with the balance Id so one currency yields one asset per account
            // type. The account type's enum member is appended to the name between two fixed
            // strings, and IsoCode copies the changed name.
            var 계정 = 낿(자산);

            계정.Id = 계정자산.Id;
            계정.Name += a.ai.낒널() + 계정자산.Type.GetEnumMember() + a.ai.낒냢();
            계정.IsoCode = 계정.Name;

            return 계정;
        }

        private MessageOpenOrder CreateOpenOrder(납냟 주문)
        {
            // Quantity is Size, else Funds, else 0. For example, Size null and Funds 250 gives
            // 250.
            var 결과 = new MessageOpenOrder(주문.Symbol)
            {
                AccountId = this.account.Id,
                TotalQuantity = 주문.Size ?? 주문.Funds ?? 0
            };

            base.낿(결과, (OrderReplyBase)주문);

            if (결과.AdditionalInfoItems == null)
                결과.AdditionalInfoItems = new List<AdditionalInfoItem>();

            // Tags spot and margin orders with one flag item each; the override at the end of this
            // class reads those flags back. Other trade types get no item.
            if (주문.TradeType == 냬.냬냍.냃넎)
            {
                결과.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = a.ai.낒냙(),
                    NameKey = loc.key(a.ai.낒넅()),
                    Value = true
                });
            }
            else if (주문.TradeType == 냬.냬냍.냃냤)
            {
                결과.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = a.ai.낒냑(),
                    NameKey = loc.key(a.ai.낒냑()),
                    Value = true
                });
            }

            return 결과;
        }

        /// <summary>
        /// Waits at most 5000 ms. It returns null on any error or when no order is found; 낣 below
        /// does the same with the client's 낒 call.
        /// </summary>
        protected override MessageOpenOrder 낰(string orderId)
        {
            var 유예시간 = new CancellationTokenSource(5000);
            var 주문 = this.apiClient.낿(orderId, 유예시간.Token, out string 오류);

            if (주문 != null && string.IsNullOrEmpty(오류))
                return this.CreateOpenOrder(주문);

            return null;
        }

        protected override MessageOpenOrder 낣(string orderId)
        {
            var 유예시간 = new CancellationTokenSource(5000);
            var 주문 = this.apiClient.낒(orderId, 유예시간.Token, out string 오류);

            if (주문 != null && string.IsNullOrEmpty(오류))
                return this.CreateOpenOrder(주문);

            return null;
        }

        double? 납넎.낿(ApiSymbol 심볼, string 코인, 냬.냬냦 마진모드, OrderRequestParameters 파라미터)
        {
            // Margin mode 0 reads the 냃넎 account type; any other value reads 냃냤. It returns null
            // when that type or coin has no balance.
            var 계정 = 마진모드 == 0 ? 냬.냬넋.냃넎 : 냬.냬넋.냃냤;

            if (this.accountBalances.TryGetValue(계정, out var 종류) && 종류.Balances.TryGetValue(코인, out var 자산))
                return 자산.Available;

            return null;
        }

        /// <summary>
        /// True only when margin trading is on and the symbol is a 냬.냬냽 with IsMarginEnabled set.
        /// </summary>
        bool 납냤.낿(ApiSymbol 심볼)
        {
            if (this.SupportMarginTrading)
            {
                var 마버심 = 심볼 as 냬.냬냽;

                if (마버심 != null)
                    return 마버심.IsMarginEnabled;
            }

            return false;
        }

        /// <summary>
        /// Sums TotalInUSD over every balance of every account type under the lock, and stores the
        /// sum on the account. With push left at true, the updated account message is also sent.
        /// </summary>
        private void UpdateTotalInUsd(bool push = true)
        {
            var 계정들 = 0.0;

            lock (this.accountBalances)
            {
                foreach (var 종류 in this.accountBalances.Values)
                {
                    foreach (var 자산 in 종류.Balances.Values)
                        계정들 += 자산.TotalInUSD;
                }
            }

            this.account.SpotTotalInUSD = 계정들;

            if (push)
                this.PushMessage(this.account.낿());
        }

        /// <summary>
        /// Every id maps to the single account id.
        /// </summary>
        protected override string 냯(string id)
        {
            return this.account.Id;
        }

        public override IBalanceCalculator 낒(Symbol symbol, Account account)
        {
            // A new calculator wrapping this vendor is built on every call.
            return new 냬.냬낔(this);
        }

        /// <summary>
        /// Rebuilds the margin-mode parameter from the trade-type flag that CreateOpenOrder
        /// attached. The old entry is removed by name and re-added as 냃냯 for spot or 냃냬 for margin.
        /// Neither is re-added if no flag is found.
        /// </summary>
        protected override void 낿(PlaceOrderRequestParameters parameters, MessageOpenOrder openOrder)
        {
            base.낿(parameters, openOrder);

            var 결과 = parameters.AdditionalParameters.ToList();
            var 추가 = openOrder.AdditionalInfoItems.ToDictionary(q => q.Id);

            결과.RemoveAll(q => q.Name == a.ai.냝());

            if (추가.ContainsKey(a.ai.낒냙()))
                 냬.냬낱.낿(결과, 냬.냬냦.냃냯, 0);

            if (추가.ContainsKey(a.ai.낒냑()))
                냬.냬낱.낿(결과, 냬.냬냦.냃냬, 0);

            parameters.AdditionalParameters = 결과;
        }
    }
}
