/*
 * Extends a generic base vendor for a swap market and adds margin-mode routing on top of it. After
 * the base connection succeeds, it fetches two collections through the REST client and caches each
 * item by OrderId; a failure or cancellation in either fetch turns the connection result into a
 * failure or cancel. Requests to place, modify, cancel or close are sent to one of two client
 * methods, chosen by whether the margin mode is Cross; the matching leverage rate is written onto
 * the request first. Leverage rate lists, the current leverage and user edits made through symbol
 * info selectors update the symbol objects and push notification messages. Trade and order history
 * is merged from the base result and client queries filtered by the requested time range, and
 * balances are converted using a cross rate.
 */
using a;
using HuobiGlobalFullVendor.API;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 낣
{
    internal class UsdtSwapVendor : 낰.낰낖<낣냒, 낣냪, 낣냟, 낣냖, 낣냴, UsdtSwapRestClient>
    {
        /// <summary>
        /// Holds the same instance that is passed to the base constructor, kept with its concrete
        /// type for the direct client calls below.
        /// </summary>
        private readonly UsdtSwapRestClient client;
        public UsdtSwapVendor(UsdtSwapRestClient api) : base(api)
        {
            client = api;
        }
        /// <summary>
        /// Runs the base connection first; the base result is returned unchanged when it was
        /// cancelled or did not reach Connected, so no client fetches happen in that case.
        /// </summary>
        protected override ConnectionResult 낿(CancellationToken token, CancellationTokenSource connectionSource)
        {
            ConnectionResult _ = base.낿(token, connectionSource);
            if (_.Cancelled || _.State != ConnectionState.Connected)
                return _;
            // The same value from 넌() feeds both fetches below.
            var _s = 넌();
            var _o = this.낿<낣냖>(_s, ii => client.bh(ii, token), new[] { token, connectionSource.Token });
            // Cancellation is checked before the error, so a cancel during the fetch is reported
            // as cancelled even if an error was also produced.
            if (token.IsCancellationRequested || connectionSource.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(az.냨());

            if (!string.IsNullOrEmpty(_o.Error))
                return ConnectionResult.CreateFail(_o.Error);

            // Assigning through the indexer means a repeated OrderId keeps the last item seen.
            if (_o.Items != null)
                foreach (var i in _o.Items)
                    냝넃[i.OrderId] = i;
            // Runs only after the first collection is cached; if this fetch fails, the first
            // collection stays stored in 냝넃 even though the connection reports failure.
            var _po = this.낿<낣냴>(_s, ii => client.bi(ii, token), new[] { token, connectionSource.Token });
            if (token.IsCancellationRequested || connectionSource.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(az.냨());

            if (!string.IsNullOrEmpty(_po.Error))
                return ConnectionResult.CreateFail(_po.Error);

            if (_po.Items != null)
                foreach (var i in _po.Items)
                    냝냳[i.OrderId] = i;

            return ConnectionResult.CreateSuccess(az.냨());
        }
        /// <summary>
        /// Falls back to the base calculation when the position id is not in 냝냔 or its contract
        /// code has no entry in 냻난; otherwise reports the position's own Profit as gross PnL.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!냝냔.TryGetValue(parameters.PositionId, out var position))
                return base.CalculatePnL(parameters);

            if (!냻난.TryGetValue(position.ContractCode, out var i))
                return base.CalculatePnL(parameters);

            var _r = new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = az.낒낞(),
                    Value = position.Profit,
                    ValuePercent = 낿(parameters,
                        i, position.Profit)
                }
            };
            return _r;
        }
        protected override 낰.낰나 낿(낣냒 symbol, 낰.낰냢 request, PlaceOrderRequestParameters parameters, out string error)
        {
            // The margin mode comes from the order's additional parameters; only Cross selects the
            // first client call, and every other value selects the second.
            var _ = parameters.AdditionalParameters.GetVisibleValue<HoubiGlobalDirevativeUsdtSwapMarginMode>(az.낒낸());
            // The leverage sent is the symbol's cross or isolated rate depending on the mode.
            request.LeverageRate = GetLeverageRate(symbol, _);
            return _ == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? client.넌(request, parameters.CancellationToken, out error) : client.낿(request, parameters.CancellationToken, out error);
        }
        /// <summary>
        /// Unlike placement, modifying an existing order routes by the MarginMode stored on the
        /// order itself.
        /// </summary>
        protected override 낰.낰냑 낿(낣냒 symbol, 낣냖 order, CancellationToken token, out string error) => order.MarginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? client.bm(order, token, out error) : client.낿(order, token, out error);
        protected override 낰.낰냑 낿(낣냒 symbol, 낣냴 order, CancellationToken token, out string error) => order.MarginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? client.bn(order, token, out error) : client.낿(order, token, out error);
        /// <summary>
        /// Closing through order parameters reads the margin mode from the request's additional
        /// parameters.
        /// </summary>
        protected override 낰.낰나 낿(낣냒 symbol, 낰.낰냢 request, OrderRequestParameters parameters, out string error)
        {
            var _ = parameters.AdditionalParameters.GetVisibleValue<HoubiGlobalDirevativeUsdtSwapMarginMode>(az.낒낸());
            return SendCloseOrder(symbol, request, _, parameters.CancellationToken, out error);
        }
        /// <summary>
        /// Closing a position uses the position's stored MarginMode rather than any value the user
        /// picked.
        /// </summary>
        protected override 낰.낰나 낿(낣냒 symbol, 낰.낰냢 request, 낣냟 position, ClosePositionRequestParameters parameters, out string error) => SendCloseOrder(symbol, request, position.MarginMode, parameters.CancellationToken, out error);
        /// <summary>
        /// Follows the same pattern as the first placement overload, but sends the request through
        /// a different pair of client methods.
        /// </summary>
        protected override 낰.낰나 낒(낣냒 symbol, 낰.낰냢 request, PlaceOrderRequestParameters parameters, out string error)
        {
            var _ = parameters.AdditionalParameters.GetVisibleValue<HoubiGlobalDirevativeUsdtSwapMarginMode>(az.낒낸());
            request.LeverageRate = GetLeverageRate(symbol, _);
            return _ == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? client.냎(request, parameters.CancellationToken, out error) : client.낭(request, parameters.CancellationToken, out error);
        }
        /// <summary>
        /// Shared by both close paths so leverage is set on the request before it is routed by
        /// margin mode.
        /// </summary>
        private 낰.낰나 SendCloseOrder(낣냒 symbol, 낰.낰냢 request, HoubiGlobalDirevativeUsdtSwapMarginMode marginMode, CancellationToken token, out string error)
        {
            request.LeverageRate = GetLeverageRate(symbol, marginMode);
            return marginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? client.냶(request, token, out error) : client.낒(request, token, out error);
        }
        /// <summary>
        /// Loads the available leverage lists: the first response fills AvailableLeverageRates and
        /// the second fills AvailableCrossLeverageRates. An error returns silently, so an error on
        /// the first call also skips the second, and symbols not found in 냻난 are ignored.
        /// </summary>
        protected override void 낒(CancellationToken token)
        {
            var _l = client.냎(token, out string _r);
            if (!string.IsNullOrEmpty(_r))
                return;
            foreach (var i in _l)
            {
                if (냻난.TryGetValue(i.Symbol, out var _lr))
                    _lr.AvailableLeverageRates = i.AvailableLevelRates;
            }
            _l = client.낰(token, out _r);
            if (!string.IsNullOrEmpty(_r))
                return;
            foreach (var i in _l)
            {
                if (냻난.TryGetValue(i.Symbol, out var _lrr))
                    _lrr.AvailableCrossLeverageRates = i.AvailableLevelRates;
            }
        }
        /// <summary>
        /// In Cross mode every entry in ContractDetail updates that contract's cross leverage; in
        /// Isolated mode only the single ContractCode is updated. Any other mode, or Cross with a
        /// null ContractDetail, changes nothing.
        /// </summary>
        protected override void 낿(낣냪 info, bool notify = true)
        {
            if (info.MarginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross && info.ContractDetail != null)
            {
                foreach (var i in info.ContractDetail)
                {
                    if (냻난.TryGetValue(i.ContractCode, out var symbol))
                        UpdateCrossLeverage(symbol, i.Leverage, notify);
                }
            }
            else if (info.MarginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Isolated && 냻난.TryGetValue(info.ContractCode, out var symbol))
                낿(symbol, info.Leverage, notify);
        }
        private void OnCrossLeverageSettingChanged(SettingItem item, 낣냒 symbol)
        {
            // Strips the same suffix that is appended to displayed leverage values, then parses an
            // integer; a null or non-numeric value does nothing.
            if (int.TryParse(item.Value?.ToString().Replace(az.낒냷(), az.냨()) ?? string.Empty, out int leverage))
            {
                // This compares against CrossLeverageRate, so picking the current cross value
                // makes no request.
                if (symbol.CrossLeverageRate == leverage)
                    return;
                // The request gets its own 60-second timeout and is not tied to any caller token.
                var _m = new CancellationTokenSource(TimeSpan.FromSeconds(60));
                // On error a refuse ticket is pushed and the local rate is left unchanged; on
                // success the rate returned by the server is applied, which may differ from the
                // one requested.
                var _mm = client.bg(symbol, leverage, _m.Token, out string _mmm);
                if (!string.IsNullOrEmpty(_mmm))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(_mmm));
                    return;
                }
                UpdateCrossLeverage(symbol, _mm.LeverRate, true);
            }
        }
        /// <summary>
        /// Returning early when the rate is unchanged avoids pushing duplicate notifications.
        /// </summary>
        protected void UpdateCrossLeverage(낣냒 symbol, int leverage, bool notify = true)
        {
            if (symbol.CrossLeverageRate == leverage)
                return;
            symbol.CrossLeverageRate = leverage;
            if (notify)
            {
                var _ = loc._(az.낒냑(), null, az.낭낔());
                // The info text is built from a localized prefix, the symbol name, the leverage
                // and the display suffix, joined by separators.
                PushMessage(MessageDealTicket.CreateInfoDealTicket(_, $"{loc._(az.낒나(), null, az.낭낔())}{az.널()}{symbol.SymbolName}{az.낒넍()}{leverage}{az.낒냷()}"));
                // Pushes the message built by 낿(symbol) so listeners see the new value.
                PushMessage(낿(symbol));
            }
        }
        /// <summary>
        /// Starts from the base result and appends to it, so cancellation or an error still returns
        /// whatever the base supplied; errors are also shown as a refuse ticket.
        /// </summary>
        protected override IList<MessageTrade> 낿(TradesHistoryRequestParameters parameters, int limit, float progressStart, float progressEnd)
        {
            var _ = base.낿(parameters, limit, progressStart, progressEnd);
            var tt = parameters.CancellationToken;
            if (tt.IsCancellationRequested)
                return _;
            var _tt = 넌();
            var _rr = this.낿<낣냮>(_tt, ii => client.bj(ii, HoubiGlobalDirevativeTradeTransactionType.All, limit, tt), new[] { tt });
            if (tt.IsCancellationRequested)
                return _;
            if (!string.IsNullOrEmpty(_rr.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(_rr.Error));
                return _;
            }
            if (_rr.Items == null) return _;
            foreach (var i in _rr.Items)
            {
                if (i == null || !냻난.TryGetValue(i.ContractCode, out var _t))
                    continue;
                // Both ends of the From–To range are inclusive; null items and contracts unknown
                // to 냻난 were skipped above.
                if (i.CreateTime < parameters.From || i.CreateTime > parameters.To)
                    continue;
                _.Add(this.낿(_t, i));
            }
            return _;
        }
        /// <summary>
        /// Merges two client queries into the base result; if the second query fails or is
        /// cancelled, entries already added from the first remain in the returned list.
        /// </summary>
        protected override IList<MessageOrderHistory> 낿(OrdersHistoryRequestParameters parameters, int limit, float progressStart, float progressEnd)
        {
            var _ = base.낿(parameters, limit, progressStart, progressEnd);
            var tt = parameters.CancellationToken;
            if (tt.IsCancellationRequested)
                return _;
            var _tt = 넌();
            var _rr = this.낿<낣냖>(_tt, ii => client.bk(ii, limit, tt), new[] { tt });
            if (tt.IsCancellationRequested)
                return _;
            if (!string.IsNullOrEmpty(_rr.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(_rr.Error));
                return _;
            }
            if (_rr.Items == null) return _;
            foreach (var i in _rr.Items)
            {
                if (i == null || !냻난.TryGetValue(i.ContractCode, out var _t))
                    continue;
                if (i.CreateTime < parameters.From || i.CreateTime > parameters.To)
                    continue;
                _.Add(낿(낿(_t, i)));
            }
            var _rrr = this.낿<낣냴>(_tt, ii => client.bl(ii, limit, tt), new[] { tt });
            if (tt.IsCancellationRequested)
                return _;
            if (!string.IsNullOrEmpty(_rrr.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(_rrr.Error));
                return _;
            }
            if (_rrr.Items == null) return _;
            foreach (var i in _rrr.Items)
            {
                if (i == null || !냻난.TryGetValue(i.ContractCode, out var _t))
                    continue;
                if (i.CreateTime < parameters.From || i.CreateTime > parameters.To)
                    continue;
                _.Add(낿(낿(_t, i, null)));
            }
            return _;
        }
        /// <summary>
        /// Creates a new UsdtSwapOrderCalculator on each call; the symbol and account arguments are
        /// not used.
        /// </summary>
        internal override IBalanceCalculator 낿(Symbol symbol, Account account) => new UsdtSwapOrderCalculator(this, this);
        /// <summary>
        /// Adds two editable selectors with the same group and SortIndex, one for the isolated rate
        /// and one for the cross rate. Each shows the rate with a suffix that the change handlers
        /// strip before parsing.
        /// </summary>
        protected override void 낿(낣냒 symbol, MessageSymbol message)
        {
            var _ = message.SymbolAdditionalInfo;
            _.Add(new AdditionalInfoItem
            {
                GroupInfo = az.낧(),
                Id = az.낭냩(),
                NameKey = loc._(az.낭냗(), null, az.낭낔()),
                ToolTipKey = loc._(az.낭냗(), null, az.낭낔()),
                DataType = ComparingType.String,
                Value = symbol.LeverageRate + az.낒냷(),
                SortIndex = 100,
                EditingInfo = new EditingInfo
                {
                    SettingItem = new SettingItemSelector(az.낭냿(), symbol.LeverageRate + az.낒냷(), symbol.AvailableLeverageRates.Select(i => i + az.낒냷()).ToList()),
                    ValueChanged = i => this.낿(i, symbol)
                }
            });
            var _b = message.SymbolAdditionalInfo;
            _b.Add(new AdditionalInfoItem
            {
                GroupInfo = az.낧(),
                Id = az.낭낫(),
                NameKey = loc._(az.낭넊(), null, az.낭낔()),
                ToolTipKey = loc._(az.낭넊(), null, az.낭낔()),
                DataType = ComparingType.String,
                Value = symbol.CrossLeverageRate + az.낒냷(),
                SortIndex = 100,
                EditingInfo = new EditingInfo
                {
                    SettingItem =
                        new SettingItemSelector(az.낭냃(), symbol.CrossLeverageRate + az.낒냷(), symbol.AvailableCrossLeverageRates.Select(i => i + az.낒냷()).ToList()),
                    ValueChanged = i => OnCrossLeverageSettingChanged(i, symbol)
                }
            });
        }
        /// <summary>
        /// Appends a fixed suffix to the given name.
        /// </summary>
        protected override string 넌(string name) => name + az.낭냒();
        /// <summary>
        /// TotalInUSD is the raw TotalBalance, and TotalInBTC is that total divided by the first
        /// cross rate found of the two pairs tried. For example, a balance of 50000 with a rate of
        /// 25000 gives 2. If neither rate is found, TotalInBTC stays 0.
        /// </summary>
        protected override void 낿(낣냪 info, MessageCryptoAssetBalances balances)
        {
            var _ = 0.0M;
            var _a = balances.TotalBalance;
            if (냻넎.TryGetCrossRate(az.낒낮(), az.낒냅(), out double _r)
                || 냻넎.TryGetCrossRate(az.낒낮(), az.낒낞(), out _r))
                _ = (decimal)_a / (decimal)_r;
            balances.TotalInBTC = (double)_;
            balances.TotalInUSD = _a;
        }
        /// <summary>
        /// Every mode other than Cross uses LeverageRate.
        /// </summary>
        private int GetLeverageRate(낣냒 symbol, HoubiGlobalDirevativeUsdtSwapMarginMode marginMode) => marginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross ? symbol.CrossLeverageRate : symbol.LeverageRate;
        /// <summary>
        /// Only the one asset compared here, when it is present in 냝냦, is answered from
        /// MarginStatic; every other case defers to the base.
        /// </summary>
        public override bool 낒(string asset, out double value)
        {
            if (asset == az.낒낞())
                if (냝냦.TryGetValue(asset, out var info))
                {
                    value = info.MarginStatic.Value;
                    return true;
                }
            return base.낒(asset, out value);
        }
    }
}
