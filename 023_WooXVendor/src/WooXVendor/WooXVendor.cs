/*
 * Connects the trading platform to the exchange through a wrapper vendor. GetVendorMetaData
 * describes the default connection and builds its settings. Connect checks the network and the
 * three credentials, then builds an API client and an inner WooXInternalVendor. Every other
 * override hands its call to that inner vendor. Messages from the inner vendor reach the platform
 * through Vendor_NewMessage, which Connect subscribes and Disconnect removes. Connect must succeed
 * before any other call, because each of them acts on the inner vendor it creates.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WooXVendor.API;
using WooXVendor.Common;

namespace WooXVendor
{
    public class WooXVendor : Vendor
    {
        /// <summary>
        /// Inner vendor that does the real work; null until Connect assigns it, and replaced by a
        /// new instance on each Connect.
        /// </summary>
        private Vendor vendor;
        /// <summary>
        /// Static metadata the platform reads before any instance exists: a default connection
        /// carrying a registration link, plus a factory that builds fresh setting items each time
        /// it is called.
        /// </summary>
        public static VendorMetaData GetVendorMetaData() => new VendorMetaData()
        {
            VendorName = Resources.VendorName,
            GetDefaultConnections = () => new List<ConnectionInfo>()
            {
                CreateDefaultConnectionInfo(
                    callingAssembly: typeof(WooXVendor).Assembly,
                    name: Resources.VendorName,
                    description: Resources.VendorName,
                    iconPath: Resources.Icon,
                    links: new List<ConnectionInfoLink>()
                    {
                        new ConnectionInfoLink() { Text = Resources.RegisterLinkText, URL = Resources.RegisterLinkUrl }
                    }
                )
            },

            GetConnectionParameters = () =>
            {
                // Builds two groups: a credentials group, whose items Connect reads by the path
                // [group, key], and a PnL group, which Connect reads with GetValueOrDefault by
                // group and key, so the keys here must match the ones Connect uses.
                var settingItems = new List<SettingItem>();

                // The secret is wrapped in a PasswordHolder, and Connect casts the stored value
                // back to that type.
                settingItems.Add(new SettingItemGroup(Resources.ConnectionParametersInfo, new List<SettingItem>()
                {
                    new SettingItemString(Resources.ApplicationIdKey, string.Empty, 0) { Text = loc.key(Resources.ApplicationId) },
                    new SettingItemString(Resources.ApiKeyKey, string.Empty, 0) { Text = loc.key(Resources.ApiKey) },
                    new SettingItemPassword(Resources.SecretKey, new PasswordHolder(Resources.SecretKey, true, Resources.SecretKey), 0) { Text = loc.key(Resources.SecretKey) }
                }));
                // Both selectors store enum descriptions as plain strings, with Last and ROE as
                // the defaults; Connect turns them back into enum values by comparing strings.
                settingItems.Add(new SettingItemGroup(Resources.PnlpercentCalculationTypeKey, new List<SettingItem>()
                {
                    new SettingItemSelector(Resources.PnlpercentCalculationBasisPriceTypeKey, WooXPnlBasisPriceType.Last.GetDescription(), new string[]{ WooXPnlBasisPriceType.Last.GetDescription(),WooXPnlBasisPriceType.Mark.GetDescription() }, 0){ Text = loc._("Pnl price type", null, Resources.WooXVendor) },
                    new SettingItemSelector(Resources.PnlpercentCalculationFormulaTypeKey, WooXPnlPercentCalculationType.ROE.GetDescription(), new string[]{ WooXPnlPercentCalculationType.ROE.GetDescription(),WooXPnlPercentCalculationType.PriceChange.GetDescription() }, 0){ Text = loc._("Pnl price type", null, Resources.WooXVendor) },
                }));
                return settingItems;
            }
        };

        /// <summary>
        /// Checks that each precondition holds, then builds the inner vendor and hands it the same
        /// request; the first failing check returns its own failure and nothing is created.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Checked before any setting is read, so an offline machine fails at once with a
            // network message.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc._(Resources.NetworkInterface, null, Resources.WooXVendor));
            }

            var parameters = connectRequestParameters.ConnectionSettings;
            var applicationId = string.Empty;
            var pathToCheck = new[] { Resources.ConnectionParametersInfo, Resources.ApplicationIdKey };
            // GetItemByPath gives null for a missing item; the null-conditional leaves
            // applicationId empty, and the next check rejects it.
            var itemForValidation = parameters.GetItemByPath(pathToCheck);

            if (itemForValidation?.Value != null)
            {
                applicationId = itemForValidation.Value.ToString();
            }

            if (string.IsNullOrEmpty(applicationId))
            {
                return ConnectionResult.CreateFail(loc._($"You should specify {Resources.ApplicationId}!", null, Resources.WooXVendor));
            }

            var apiKey = string.Empty;
            pathToCheck = new[] { Resources.ConnectionParametersInfo, Resources.ApiKeyKey };
            itemForValidation = parameters.GetItemByPath(pathToCheck);

            if (itemForValidation?.Value != null)
            {
                apiKey = itemForValidation.Value.ToString();
            }

            if (String.IsNullOrEmpty(apiKey))
            {
                return ConnectionResult.CreateFail(loc._($"You should specify {Resources.ApiKey}!", null, Resources.WooXVendor));
            }

            var secretKey = string.Empty;
            pathToCheck = new[] { Resources.ConnectionParametersInfo, Resources.SecretKey };
            itemForValidation = parameters.GetItemByPath(pathToCheck);

            if (itemForValidation?.Value != null)
            {
                // A null holder or password leaves secretKey null, which IsNullOrEmpty rejects
                // just as it rejects an empty string.
                secretKey = ((PasswordHolder)itemForValidation.Value)?.Password?.ToString();
            }

            if (String.IsNullOrEmpty(secretKey))
            {
                return ConnectionResult.CreateFail(loc._($"You should specify {Resources.SecretKey}!", null, Resources.WooXVendor));
            }

            // If the stored string is the Mark description, it does not equal the Last
            // description, so Mark is chosen; any value other than the Last description selects
            // Mark, and in the same way any formula other than ROE gives PriceChange.
            WooXPnlBasisPriceType pnlBasisPriceType = parameters.GetValueOrDefault(string.Empty, Resources.PnlpercentCalculationTypeKey, Resources.PnlpercentCalculationBasisPriceTypeKey) == WooXPnlBasisPriceType.Last.GetDescription() ? WooXPnlBasisPriceType.Last : WooXPnlBasisPriceType.Mark;
            WooXPnlPercentCalculationType pnlPercentCalculationType = parameters.GetValueOrDefault(string.Empty, Resources.PnlpercentCalculationTypeKey, Resources.PnlpercentCalculationFormulaTypeKey) == WooXPnlPercentCalculationType.ROE.GetDescription() ? WooXPnlPercentCalculationType.ROE : WooXPnlPercentCalculationType.PriceChange;

            // Top-level setting read with an empty default; when it is missing or empty, the
            // vendor name is used. Both the connection settings and the inner vendor receive it.
            var NON_TRADING_SETTINGS = parameters.GetValueOrDefault(string.Empty, "NON_TRADING_SETTINGS");
            if (string.IsNullOrEmpty(NON_TRADING_SETTINGS))
            {
                NON_TRADING_SETTINGS = Resources.VendorName;
            }

            // Combines the credentials, that name and the whole settings tree into the client's
            // connection settings.
            var tradingApiAccessor = new WooXApiClient(Core.WooXConnectionSettings.Create(applicationId, apiKey, secretKey, NON_TRADING_SETTINGS, parameters));
            this.vendor = new WooXInternalVendor(tradingApiAccessor, pnlBasisPriceType, pnlPercentCalculationType, NON_TRADING_SETTINGS);
            // Subscribed before the inner Connect runs, so messages raised while connecting are
            // already passed on.
            this.vendor.NewMessage += this.Vendor_NewMessage;

            // The inner vendor's connection result is returned as it is.
            return this.vendor?.Connect(connectRequestParameters);
        }

        public override void OnConnected(CancellationToken token)
        {
            // Passes the post-connect stage to the inner vendor; does nothing if Connect never
            // assigned one.
            this.vendor?.OnConnected(token);
        }

        /// <summary>
        /// Disconnects the inner vendor before unsubscribing, so messages it raises while
        /// disconnecting still reach the platform; the base class runs last.
        /// </summary>
        public override void Disconnect()
        {
            if (this.vendor != null)
            {
                this.vendor.Disconnect();
                this.vendor.NewMessage -= this.Vendor_NewMessage;
            }

            base.Disconnect();
        }

        public override PingResult Ping()
        {
            // Returns null when there is no inner vendor.
            return this.vendor?.Ping();
        }

        /// <summary>
        /// Passes each inner vendor message on to the platform's message stream.
        /// </summary>
        private void Vendor_NewMessage(object sender, VendorEventArgs e)
        {
            this.PushMessage(e.Message);
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // Dereferences the inner vendor without a null check, so Connect must have run.
            var result = vendor.GetRules(token);

            // While the current UTC time is before a fixed cutoff, adds a free-provider licence
            // rule to the list the inner vendor returned; after the cutoff, that list comes back
            // unchanged.
            if (DateTime.UtcNow < new DateTime(2023, 02, 01))
            {
                result.Add(new LicenceMessageRule() { Name = Resources.ExternalProviderFree, Value = true });
            }

            return result;
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Like GetRules, this and GetCryptoAssetBalances call the inner vendor directly.
            return this.vendor.GetAccounts(token);
        }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            return this.vendor.GetCryptoAssetBalances(token);
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            // This method and those below return the inner vendor's result, or null when Connect
            // has not created one.
            return this.vendor?.GetSymbols(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return this.vendor?.GetSymbolTypes(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return this.vendor?.GetAssets(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return this.vendor?.GetExchanges(token);
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            return this.vendor?.GetAllowedOrderTypes(token);
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return vendor?.GetPendingOrders(token);
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return this.vendor?.GetPositions(token);
        }

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            // The inner vendor computes PnL using the basis price and formula chosen in Connect.
            return this.vendor?.CalculatePnL(parameters);
        }


        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Order and position operations go straight to the inner vendor; the result is null if
            // there is none.
            return this.vendor?.PlaceOrder(parameters);
        }

        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            return this.vendor?.PlaceMultiOrder(parameters);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return this.vendor?.ModifyOrder(parameters);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return this.vendor?.CancelOrder(parameters);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return this.vendor?.ClosePosition(parameters);
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Quote subscriptions are forwarded; with no inner vendor the call does nothing.
            this.vendor?.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            this.vendor?.UnSubscribeSymbol(parameters);
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            // History metadata and bar loading come entirely from the inner vendor.
            return this.vendor?.GetHistoryMetadata(cancelationToken);
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return this.vendor?.LoadHistory(requestParameters);
        }

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            // Report types and report generation are also delegated.
            return this.vendor?.GetReportsMetaData(token);
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            return this.vendor?.GenerateReport(reportRequestParameters);
        }

        public override void SendCustomRequest(RequestParameters parameters)
        {
            // Custom requests are forwarded without a result; nothing happens before Connect.
            this.vendor?.SendCustomRequest(parameters);
        }

        public override TradesHistoryMetadata GetTradesMetadata()
        {
            // Trade and order history queries are answered by the inner vendor.
            return this.vendor?.GetTradesMetadata();
        }

        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            return this.vendor?.GetTrades(parameters);
        }

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            return this.vendor?.GetOrdersHistory(parameters);
        }
    }
}
