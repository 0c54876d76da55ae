/*
 * Extends the Binance trading vendor to margin accounts. On connect it loads the isolated margin
 * account data and the isolated margin symbol list into the shared Context.Cache, then creates one
 * listen token per isolated pair and subscribes to their execution streams, waiting until the
 * subscription reports connected. Once connected, repeaters refresh the isolated and margin
 * account data and renew the listen tokens. A refresh that brings new isolated pairs subscribes to
 * them and loads their open orders. Borrow and repay are offered as account operations whose
 * settings are kept in step by relation callbacks and update handlers that read the cache and
 * MaxBorrowableProvider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using BinanceAPI.Clients.Models.ApiLimits;

using StreamConnectionManager.Models;
using BinanceVendor.Business;
using BinanceVendor.Common;

namespace BinanceVendor.Vendors
{
    /// <summary>
    /// Binance margin vendor with isolated margin accounts, borrowing and repaying
    /// </summary>
    class BinanceMarginVendor : BinanceTradingVendorBase
    {
        /// <summary>
        /// Used only after an isolated account refresh, to push a rebuilt message for each isolated
        /// pair found in the symbol cache.
        /// </summary>
        public ISymbolVendor SymbolVendor { get; init; }
        /// <summary>
        /// Queried by GetBorrowableBalance: by asset alone for the spot type, by symbol id and
        /// asset for the isolated type.
        /// </summary>
        public BinanceMaxBorrowableProvider MaxBorrowableProvider { get; init; }

        /// <summary>
        /// Keyed by isolated symbol. GetListenTokens clears and refills it, LoadOpenOrders adds or
        /// overwrites single entries, and ProcessMessage matches stream names against its token
        /// values.
        /// </summary>
        private readonly IDictionary<string, BinanceListenToken> listenTokensBySymbol;

        /// <summary>
        /// Set in Connect by casting ApiClient, so it stays null until Connect has passed that
        /// cast; every isolated, borrow and repay request goes through it.
        /// </summary>
        private IBinanceMarginTradingClient ApiClientSpecific { get; set; }

        public BinanceMarginVendor(StreamConnectionManagerConfig config)
            :base(config)
        {
            listenTokensBySymbol = new Dictionary<string, BinanceListenToken>();
        }

        /// <summary>
        /// Runs the base connection first, then loads isolated account data, then isolated symbols,
        /// then listen tokens. After each step an error returns a failed result and a cancellation
        /// returns a cancelled result, so later steps never run on partial data. The order matters:
        /// GetListenTokens reads the isolated account assets cached by the first step.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            var connectionResult = base.Connect(parameters);

            if (connectionResult.State != ConnectionState.Connected)
            {
                return connectionResult;
            }

            var cancellationToken = parameters.CancellationToken;
            var progress = parameters.ConnectingProgress;

            // The as-cast yields null when the client does not implement the margin interface, and
            // the next check turns that into a failed connection.
            this.ApiClientSpecific = ApiClient as IBinanceMarginTradingClient;

            if (ApiClientSpecific == null)
            {
                return ConnectionResult.CreateFail(CodeLangExternalMarketVendor.cMarginClientNotSpecified, null);
            }

            progress.Report("Loading Isolated Account Information...");

            Context.Cache.IsolatedMarginAccountInformation = ApiClientSpecific.GetIsolatedMarginAccountInformationAsync(BinanceRequestPriority.High, cancellationToken)
                .Sync(out var error);

            if (error != null)
            {
                return ConnectionResult.CreateFail(error.ToString(), null);
            }

            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(CodeLangExternalMarketVendor.cLoadCancelledByUserTemplatePlaceholder);
            }

            progress.Report($"{CodeLangExternalMarketVendor.cLoading}...");

            var allIsolatedMarginSymbols = ApiClientSpecific.GetAllIsolatedMarginSymbolsAsync(BinanceRequestPriority.High, cancellationToken)
                .Sync(out error);

            if (error != null)
            {
                return ConnectionResult.CreateFail(error.ToString(), null);
            }

            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(CodeLangExternalMarketVendor.cLoadCancelledByUserTemplatePlaceholder);
            }

            // Keys the symbols by their Symbol value; ToDictionary throws if two entries share a
            // symbol.
            Context.Cache.IsolatedMarginSymbols = allIsolatedMarginSymbols.ToDictionary(x => x.Symbol, x => x);

            GetListenTokens(progress, out error, cancellationToken);

            if (error != null)
            {
                return ConnectionResult.CreateFail(error.ToString(), null);
            }

            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(CodeLangExternalMarketVendor.cLoadCancelledByUserTemplatePlaceholder);
            }

            return ConnectionResult.CreateSuccess(CodeLangExternalMarketVendor.cLoadCancelledByUserTemplatePlaceholder, null);
        }

        /// <summary>
        /// Rebuilds the isolated listen tokens and their streams, and is called by Connect and by
        /// the 23-hour repeater. It requests one token per isolated pair in turn. At the first
        /// error or cancellation it returns at once, leaving the dictionary partly filled and
        /// making no subscription. Otherwise it subscribes all tokens in one call and blocks until
        /// the subscription callback signals. ManualResetEventSlim.Wait(CancellationToken) throws
        /// OperationCanceledException if the token is cancelled first.
        /// </summary>
        private void GetListenTokens(IProgress<string> progress, out BinanceError error, CancellationToken cancellationToken)
        {
            error = null;
            // Clearing happens before the portfolio margin check, so a portfolio margin connection
            // ends with no tokens, and ProcessMessage then marks no execution as isolated.
            listenTokensBySymbol.Clear();

            if (Context.ConnectionSettings.IsPortfolioMargin)
            {
                return;
            }

            // With no isolated assets no token is created, the dictionary stays empty and the
            // subscription block below is skipped.
            if (Context.Cache.IsolatedMarginAccountInformation.Assets != null)
            {
                foreach (var pair in Context.Cache.IsolatedMarginAccountInformation.Assets)
                {
                    progress?.Report($"{CodeLangExternalMarketVendor.cLoading} {pair.Symbol}...");

                    var token = ApiClientSpecific.CreateListenTokenAsync(pair.Symbol, true, BinanceRequestPriority.High, cancellationToken).Sync(out error);

                    if (error != null)
                    {
                        return;
                    }

                    if (cancellationToken.IsCancellationRequested)
                    {
                        return;
                    }

                    // Add throws if the same symbol appears twice among the isolated assets.
                    listenTokensBySymbol.Add(pair.Symbol, token);
                }
            }

            // Let's fill a user data stream.
            if (listenTokensBySymbol.Any())
            {
                // Starts unsignaled; only the callback given to Subscribe sets it, which releases
                // the Wait below.
                var streamConnectedLocker = new ManualResetEventSlim();
                var streamMetadatas = new List<StreamMetadata>();

                foreach (var token in listenTokensBySymbol.Values)
                {
                    // The stream name is the token string itself, which is what ProcessMessage
                    // later compares against to tag executions as isolated.
                    var streamMetadata = new StreamMetadata
                    {
                        Name = token.Token,
                        Topic = CodeLangExternalMarketVendor.cExecutionUpdate,
                    };

                    streamMetadatas.Add(streamMetadata);
                }

                progress?.Report(CodeLang.cConnectionToStream);

                Subscribe(streamMetadatas.ToArray(), () => streamConnectedLocker.Set());

                streamConnectedLocker.Wait(cancellationToken);
            }
        }

        /// <summary>
        /// Starts the three repeaters only after the base class has finished its own connected
        /// handling.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            // Isolated account figures and the margin account refresh every 10 seconds. Listen
            // tokens are recreated every 23 hours and their streams reconnected.
            ActionRepeater.BeginRepeat(Repeater_LoadIsolatedAccountInformation_Callback, TimeSpan.FromSeconds(10));
            ActionRepeater.BeginRepeat(Repeater_LoadListenTokens_Callback, TimeSpan.FromHours(23));
            ActionRepeater.BeginRepeat(Repeater_LoadAccountInformation_Callback, TimeSpan.FromSeconds(10));
        }

        #region Override methods

        // The margin account's balances (the account info Connect and the repeater load) reach the platform, as the
        // spot vendor's do; nothing gave them before (the account showed none).
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            // Cross rates are refreshed before the balances are converted. With no cached account
            // info or no balances an empty list is returned rather than null.
            UpdateCrossRates(token);
            return Context.Cache.AccountInfo?.Balances?.Select(b => Factory.낿(b)).ToList() ?? new List<MessageCryptoAssetBalances>();
        }

        // A balance update of the account stream (a fill, a cancel) reaches the platform, as the spot vendor's does.
        private protected override void OnAccountUpdate(BinanceAccountUpdate accountUpdate)
        {
            // After the base handling, every balance in the cached account info is pushed again,
            // not only the changed asset.
            base.OnAccountUpdate(accountUpdate);
            foreach (var balances in GetCryptoAssetBalances(Context.ConnectionCancellation))
                PushMessage(balances);
        }

        /// <summary>
        /// Returns the base open orders plus the open orders of each isolated pair, requested one
        /// pair at a time. Any error or cancellation inside the loop returns null and drops the
        /// orders already gathered, with the error passed out. Example: base gives 2 orders and
        /// pairs A and B give 1 and 0, so 3 orders are returned.
        /// </summary>
        private protected override IList<BinanceOrder> GetOpenOrders(BinanceRequestPriority priority, CancellationToken token, out BinanceError error)
        {
            var currentOpenOrders = base.GetOpenOrders(priority, token, out error)?.ToList();

            if (error != null)
            {
                return null;
            }

            // With no isolated assets the base result is returned unchanged, including a null one.
            if (Context.Cache.IsolatedMarginAccountInformation.Assets == null)
            {
                return currentOpenOrders;
            }

            // The base may return null without an error; a new list lets isolated orders still be
            // appended.
            currentOpenOrders ??= new List<BinanceOrder>();

            foreach (var pair in Context.Cache.IsolatedMarginAccountInformation.Assets)
            {
                var currentOpenOrdersIsolated = ApiClient.GetCurrentOpenOrdersAsync(pair.Symbol, true, priority, token).Sync(out error);

                if (error != null || token.IsCancellationRequested)
                {
                    return null;
                }

                if (currentOpenOrdersIsolated != null)
                {
                    currentOpenOrders.AddRange(currentOpenOrdersIsolated);
                }
            }

            return currentOpenOrders;
        }

        /// <summary>
        /// Appends a Borrow and a Repay operation to the base list. In both, a Type selector
        /// switches between spot and isolated, and the Symbol item is visible only for isolated.
        /// The Asset selector is repopulated by Relation_Condition, while the labels and the amount
        /// field are refreshed by Relation_Borrow or Relation_Repay whenever type, symbol or asset
        /// change.
        /// </summary>
        public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token)
        {
            var result = base.GetAccountOperations(token);
            // Sorted asset names fill the spot asset list, and the first becomes the default;
            // Context.Cache.Assets must hold at least one key for names[0] to exist.
            var names = Context.Cache.Assets.Keys.OrderBy(x => x).ToArray();
            string firstAsset = names[0];

            var spotType = new SelectItem(CodeLangExternalMarketVendor.cSpotDescription, CodeLangExternalMarketVendor.cSpot);
            var isolatedType = new SelectItem(CodeLangExternalMarketVendor.cIsolatedDescription, CodeLangExternalMarketVendor.cIsolated);

            // The dictionary keys name the parent items whose changes trigger the callback; this
            // relation is shared by the Asset selectors of both forms.
            var relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
            {
                [CodeLangExternalMarketVendor.cType] = null,
                [CodeLang.cSymbol] = null
            }, Relation_Condition);

            // Borrow-form dependents react to type, symbol and asset; a separate relation3 does
            // the same for the repay form with Relation_Repay.
            var relation2 = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
            {
                [CodeLangExternalMarketVendor.cType] = null,
                [CodeLang.cSymbol] = null,
                [CodeLang.cAsset] = null
            }, Relation_Borrow);

            var relation3 = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
            {
                [CodeLangExternalMarketVendor.cType] = null,
                [CodeLang.cSymbol] = null,
                [CodeLang.cAsset] = null
            }, Relation_Repay);

            // The amount field starts with Maximum 1 and 8 decimal places; Relation_Borrow and
            // BorrowAssetItems_Update later replace the maximum with the amount that can be
            // borrowed.
            result.Add(new MessageAccountOperation
            {
                Name = CodeLangExternalMarketVendor.cBorrow,
                ButtonText = CodeLangExternalMarketVendor.cBorrowAssetTemplatePlaceholder,
                Settings = new List<SettingItem>
                {
                    new SettingItemSelectorLocalized(CodeLangExternalMarketVendor.cType, value: spotType, items: new List<SelectItem>{ spotType, isolatedType }),

                    new SettingItemSymbol(CodeLang.cSymbol)
                    {
                        Relation = new SettingItemRelationVisibility(CodeLangExternalMarketVendor.cType, isolatedType)
                    },

                    new SettingItemSelector(CodeLang.cAsset, firstAsset, names)
                    {
                        Relation = relation,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cBorrowTemplatePlaceholder, $"0.00000000 {firstAsset}")
                    {
                        Relation = relation2,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cLimitTemplatePlaceholder, $"0.00000000 {firstAsset}")
                    {
                        Relation = relation2,
                    },

                    new SettingItemDoubleWithLink(CodeLang.cAmount, 0, SetAmountToMaximum)
                    {
                        Minimum = 0,
                        Maximum = 1,
                        Increment = 0.00000001,
                        DecimalPlaces = 8,
                        Dimension = firstAsset,
                        Relation = relation2,
                    },
                },

                UpdateHandler = BorrowAssetItems_Update,
                BuildConfirmationHandler = BorrowAssetItem_ConfirmationBuild,
                ExecuteHandler = BorrowAsset_Execute,
            });

            // Each of the four repay labels is matched by name in GetAvailableBalance, so a label
            // whose name has no case there is never filled.
            result.Add(new MessageAccountOperation
            {
                Name = CodeLangExternalMarketVendor.cRepay,
                ButtonText = CodeLangExternalMarketVendor.cRepayAssetTemplatePlaceholder,
                Settings = new List<SettingItem>
                {
                    new SettingItemSelectorLocalized(CodeLangExternalMarketVendor.cType, value: spotType, items: new List<SelectItem>{ spotType, isolatedType }),

                    new SettingItemSymbol(CodeLang.cSymbol)
                    {
                        Relation = new SettingItemRelationVisibility(CodeLangExternalMarketVendor.cType, isolatedType)
                    },

                    new SettingItemSelector(CodeLang.cAsset, firstAsset, names)
                    {
                        Relation = relation,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cAvailableTemplatePlaceholder, 0d.RoundToSignificant(firstAsset, -8))
                    {
                        Relation = relation3,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cInterestTemplatePlaceholder, 0d.RoundToSignificant(firstAsset, -8))
                    {
                        Relation = relation3,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cBorrowTemplatePlaceholder, 0d.RoundToSignificant(firstAsset, -8))
                    {
                        Relation = relation3,
                    },

                    new SettingItemLabel(CodeLangExternalMarketVendor.cDebtTemplatePlaceholder, 0d.RoundToSignificant(firstAsset, -8))
                    {
                        Relation = relation3,
                    },

                    new SettingItemDoubleWithLink(CodeLang.cAmount, 0, SetAmountToMaximum)
                    {
                        Minimum = 0,
                        Maximum = 1,
                        Increment = 0.00000001,
                        DecimalPlaces = 8,
                        Dimension = firstAsset,
                        Relation = relation3,
                    },
                },

                UpdateHandler = RepayAssetItems_Update,
                BuildConfirmationHandler = RepayAssetItem_ConfirmationBuild,
                ExecuteHandler = RepayAsset_Execute,
            });

            return result;
        }

        /// <summary>
        /// Repopulates the Asset selector after a parent change and returns true when it did.
        /// Changing the type to spot lists every cached asset, sorted. Changing it to isolated
        /// lists the base and quote of the current symbol, or nothing when no symbol is chosen. A
        /// visible symbol change does the same. Example: a symbol with product BTC quoted in USDT
        /// gives items BTC and USDT, with BTC selected.
        /// </summary>
        private bool Relation_Condition(SettingItemRelationParameters args)
        {
            if (args.DependentItem is not SettingItemSelector dependentSettingItemSelector)
            {
                return false;
            }

            SettingItem changedItem = args.ChangedItem;

            if (changedItem is SettingItemSelectorLocalized settingItemSelectorLocalized)
            {
                var type = settingItemSelectorLocalized.GetValue<string>();

                // The selector's value is the SelectItem value, so it compares against cSpot
                // rather than the description text.
                if (type == CodeLangExternalMarketVendor.cSpot)
                {
                    var assets = Context.Cache.Assets.Keys.OrderBy(x => x).ToArray();

                    dependentSettingItemSelector.Items = assets;
                    dependentSettingItemSelector.Value = assets[0];

                    return true;
                }

                var symbol = args.RelationValuesByParentItem.Keys.GetValue<Symbol>(CodeLang.cSymbol);

                if (symbol == null)
                {
                    dependentSettingItemSelector.Items = [];
                    dependentSettingItemSelector.Value = string.Empty;

                    return true;
                }

                // Either id is null when the symbol lacks a product or quoting currency, and that
                // null then enters the item list.
                var baseAsset = symbol.Product?.Id;
                var quoteAsset = symbol.QuotingCurrency?.Id;

                dependentSettingItemSelector.Items = new[] { baseAsset, quoteAsset };
                dependentSettingItemSelector.Value = baseAsset;

                return true;
            }

            // The Visible check ignores symbol changes while the type is spot and the Symbol item
            // is hidden.
            if (changedItem is SettingItemSymbol settingItemSymbol && changedItem.Visible)
            {
                if (settingItemSymbol.Value is Symbol symbol)
                {
                    var baseAsset = symbol.Product?.Id;
                    var quoteAsset = symbol.QuotingCurrency?.Id;

                    dependentSettingItemSelector.Items = new[] { baseAsset, quoteAsset };
                    dependentSettingItemSelector.Value = baseAsset;
                }
                else
                {
                    dependentSettingItemSelector.Items = [];
                    dependentSettingItemSelector.Value = null;
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Fills the borrow-form labels and amount field from the parent values. Without a readable
        /// asset, labels show the manual-connection text and the amount field gets a zero maximum.
        /// The Borrow label is set at once from the cache, while the Limit label and the amount
        /// field are filled inside Task.Run, so the callback returns true before their values
        /// arrive.
        /// </summary>
        private bool Relation_Borrow(SettingItemRelationParameters args)
        {
            var changedItems = args.RelationValuesByParentItem.Keys;
            var type = changedItems.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = changedItems.GetValue<Symbol>(CodeLang.cSymbol);

            if (!changedItems.TryGetAsset(out string asset))
            {
                if (args.DependentItem is SettingItemLabel settingItemLabelCheck)
                {
                    settingItemLabelCheck.Value = CodeLang.cManualConnectionRequired;
                }
                else if (args.DependentItem is SettingItemDoubleWithLink settingItemDoubleWithLinkCheck)
                {
                    settingItemDoubleWithLinkCheck.Maximum = 0;
                    settingItemDoubleWithLinkCheck.Dimension = string.Empty;
                    settingItemDoubleWithLinkCheck.LinkText = CodeLang.cManualConnectionRequired;
                }

                return false;
            }

            if (args.DependentItem is SettingItemLabel settingItemLabel)
            {
                if (settingItemLabel.Name == CodeLangExternalMarketVendor.cBorrowTemplatePlaceholder)
                {
                    // The Borrow label receives the amount already borrowed, which
                    // GetMaxBorrowable reads from the cached balances.
                    var amount = GetMaxBorrowable(type, symbol, asset);
                    settingItemLabel.Value = amount.RoundToSignificant(asset, -8);

                    return true;
                }

                if (settingItemLabel.Name == CodeLangExternalMarketVendor.cLimitTemplatePlaceholder)
                {
                    _ = Task.Run(() =>
                    {
                        settingItemLabel.Value = $"{CodeLangExternalMarketVendor.cLoading}...";

                        var maxBorrowable = GetBorrowableBalance(type, symbol, asset);

                        // A missing provider entry or a null rounded limit both leave the
                        // manual-connection text on the label.
                        settingItemLabel.Value = (maxBorrowable != null ? maxBorrowable.Limit.RoundToSignificant(asset, -8) : null)
                            ?? CodeLang.cManualConnectionRequired;
                    });

                    return true;
                }

                return false;
            }

            if (args.DependentItem is SettingItemDoubleWithLink settingItemDoubleWithLink)
            {
                // Inside the task the field first shows a loading link. The value is then reset to
                // 0, the maximum becomes the provider amount or 0, and the dimension is set to the
                // asset.
                _ = Task.Run(() =>
                {
                    settingItemDoubleWithLink.Dimension = string.Empty;
                    settingItemDoubleWithLink.LinkText = $"{CodeLangExternalMarketVendor.cLoading}...";

                    var maxBorrowable = GetBorrowableBalance(type, symbol, asset);

                    settingItemDoubleWithLink.Value = 0.0;
                    settingItemDoubleWithLink.Maximum = (double)(maxBorrowable?.Amount ?? 0);
                    settingItemDoubleWithLink.Dimension = asset;
                    settingItemDoubleWithLink.LinkText = settingItemDoubleWithLink.GetAmountLinkText();
                });

                return true;
            }

            return false;
        }

        /// <summary>
        /// Works like Relation_Borrow but synchronously, from cached balances only. A label gets
        /// the balance field chosen by its name; a missing field gives the decimal.MinValue
        /// sentinel, and the label is left unchanged. When no balance is found, labels show the
        /// no-borrow text.
        /// </summary>
        private bool Relation_Repay(SettingItemRelationParameters args)
        {
            var changedItems = args.RelationValuesByParentItem.Keys;
            var type = changedItems.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = changedItems.GetValue<Symbol>(CodeLang.cSymbol);

            if (!changedItems.TryGetAsset(out string asset))
            {
                if (args.DependentItem is SettingItemLabel settingItemLabelCheck)
                {
                    settingItemLabelCheck.Value = CodeLang.cManualConnectionRequired;
                }
                else if (args.DependentItem is SettingItemDoubleWithLink settingItemDoubleWithLinkCheck)
                {
                    settingItemDoubleWithLinkCheck.Maximum = 0;
                    settingItemDoubleWithLinkCheck.Dimension = string.Empty;
                    settingItemDoubleWithLinkCheck.LinkText = CodeLang.cManualConnectionRequired;
                }

                return false;
            }

            var balance = GetRepayableBalance(type, symbol, asset);

            if (args.DependentItem is SettingItemLabel settingItemLabel)
            {
                if (balance == null)
                {
                    settingItemLabel.Value = CodeLangExternalMarketVendor.cBorrowAssetTemplatePlaceholder1;

                    return false;
                }

                var availableBalance = GetAvailableBalance(settingItemLabel.Name, balance);

                if (availableBalance == decimal.MinValue)
                {
                    return false;
                }

                settingItemLabel.Value = ((double)availableBalance).RoundToSignificant(asset, -8);

                return true;
            }

            if (args.DependentItem is SettingItemDoubleWithLink settingItemDoubleWithLink)
            {
                settingItemDoubleWithLink.Value = 0.0;
                settingItemDoubleWithLink.Dimension = asset;

                if (balance?.Debt == null)
                {
                    settingItemDoubleWithLink.LinkText = CodeLangExternalMarketVendor.cBorrowAssetTemplatePlaceholder1;

                    return false;
                }

                // Repayment is capped at the smaller of debt and free balance, with free treated
                // as the debt when unknown. Example: debt 5, free 3 gives 3; debt 5, free null
                // gives 5.
                settingItemDoubleWithLink.Maximum = (double)Math.Min(balance.Debt.Value, balance.Free ?? balance.Debt.Value);
                settingItemDoubleWithLink.LinkText = settingItemDoubleWithLink.GetAmountLinkText();

                return true;
            }

            return false;
        }

        /// <summary>
        /// Update handler for the borrow form. It refreshes the amount maximum and the Limit label
        /// on a background task, and refreshes the Borrow label synchronously. It returns without
        /// changes when no asset can be read.
        /// </summary>
        private void BorrowAssetItems_Update(IList<SettingItem> items)
        {
            if (!items.TryGetAsset(out string asset))
            {
                return;
            }

            var type = items.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = items.GetVisibleValue<Symbol>(CodeLang.cSymbol);

            _ = Task.Run(() =>
            {
                if (items.GetItemByName(CodeLang.cAmount) is not SettingItemDoubleWithLink settingItemDoubleWithLink)
                {
                    return;
                }

                var maxBorrowable = GetBorrowableBalance(type, symbol, asset);

                // Unlike Relation_Borrow, this keeps the amount already entered and changes only
                // the maximum and the link text.
                settingItemDoubleWithLink.Maximum = (double)(maxBorrowable?.Amount ?? 0);
                settingItemDoubleWithLink.LinkText = settingItemDoubleWithLink.GetAmountLinkText();

                if (maxBorrowable != null)
                {
                    if (items.GetItemByName(CodeLangExternalMarketVendor.cLimitTemplatePlaceholder) is SettingItemLabel settingItemLabelLimit)
                    {
                        settingItemLabelLimit.Value = maxBorrowable.Limit.RoundToSignificant(asset, -8);
                    }
                }
            });

            if (items.GetItemByName(CodeLangExternalMarketVendor.cBorrowTemplatePlaceholder) is SettingItemLabel settingItemLabelBorrowed)
            {
                var value = GetMaxBorrowable(type, symbol, asset).RoundToSignificant(asset, -8);

                // Writes only when the text differs, so an unchanged value does not reassign the
                // label.
                if (settingItemLabelBorrowed.Value.ToString() != value)
                {
                    settingItemLabelBorrowed.Value = value;
                }
            }
        }

        /// <summary>
        /// Update handler for the repay form, recomputed synchronously from cached balances. Every
        /// label in the form is handled: all show the no-borrow text when no balance is found,
        /// otherwise each gets its field by name. The amount maximum and link text are rewritten
        /// only when the maximum changes.
        /// </summary>
        private void RepayAssetItems_Update(IList<SettingItem> items)
        {
            if (!items.TryGetAsset(out string asset))
            {
                return;
            }

            var type = items.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = items.GetVisibleValue<Symbol>(CodeLang.cSymbol);

            var balance = GetRepayableBalance(type, symbol, asset);

            foreach (var item in items)
            {
                if (item is SettingItemLabel)
                {
                    if (balance == null)
                    {
                        item.Value = CodeLangExternalMarketVendor.cBorrowAssetTemplatePlaceholder1;

                        continue;
                    }

                    var availableBalance = GetAvailableBalance(item.Name, balance);

                    if (availableBalance == decimal.MinValue)
                    {
                        continue;
                    }

                    var value = ((double)availableBalance).RoundToSignificant(asset, -8);

                    if (item.Value.ToString() == value)
                    {
                        continue;
                    }

                    item.Value = value;

                    continue;
                }

                if (item is SettingItemDoubleWithLink linkLabelItem)
                {
                    if (balance?.Debt == null)
                    {
                        linkLabelItem.LinkText = CodeLangExternalMarketVendor.cBorrowAssetTemplatePlaceholder1;

                        continue;
                    }

                    // Same cap as in Relation_Repay: the smaller of debt and free balance, with
                    // free defaulting to the debt.
                    var max = (double)Math.Min(balance.Debt.Value, balance.Free ?? balance.Debt.Value);

                    if (linkLabelItem.Maximum != max)
                    {
                        linkLabelItem.Maximum = max;
                        linkLabelItem.LinkText = linkLabelItem.GetAmountLinkText();
                    }
                }
            }
        }

        /// <summary>
        /// Returns null when asset or amount cannot be read. Otherwise it returns the localized
        /// borrow question followed by the amount rounded for the asset.
        /// </summary>
        private string BorrowAssetItem_ConfirmationBuild(IList<SettingItem> settingItems)
        {
            if (!settingItems.TryGetAsset(out string asset)
                || !settingItems.TryGetAmount(out double amount))
            {
                return null;
            }

            return loc._(CodeLang.cBorrowQuestion, null, CodeLang.cLocalizationContext) + ": " + amount.RoundToSignificant(asset, -8) + "?";
        }

        /// <summary>
        /// Sends the borrow request with IsIsolated true only for the isolated type, and with a
        /// null symbol id when no visible symbol is set. The error from Sync is discarded; a null
        /// transaction ends without a deal ticket, and a non-null one pushes an info ticket with
        /// the rounded amount.
        /// </summary>
        private void BorrowAsset_Execute(IList<SettingItem> settingItems)
        {
            if (!settingItems.TryGetAsset(out string asset)
                || !settingItems.TryGetAmount(out double amount))
            {
                return;
            }

            var values = settingItems.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = settingItems.GetVisibleValue<Symbol>(CodeLang.cSymbol);

            var transaction = ApiClientSpecific.BorrowAsync(
                    new BinanceBorrowQueryParams
                    {
                        IsIsolated = values == CodeLangExternalMarketVendor.cIsolated,
                        Symbol = symbol?.Id,
                        Asset = asset,
                        Amount = (decimal)amount
                    },
                    BinanceRequestPriority.High, Context.ConnectionCancellation)
                    .Sync(out _);

            if (transaction == null)
            {
                return;
            }

            PushMessage(MessageDealTicket.CreateInfoDealTicket(CodeLangExternalMarketVendor.cBorrow, CodeLangExternalMarketVendor.cBorrowedAmountTemplatePlaceholder + amount.RoundToSignificant(asset, -8)));
        }

        /// <summary>
        /// Returns the borrowed amount of the asset, or 0 when nothing is found. For the spot type
        /// it reads the cached account balance. Otherwise it reads the isolated pair whose symbol
        /// id matches, which requires a non-null symbol.
        /// </summary>
        private double GetMaxBorrowable(string type, Symbol symbol, string asset)
        {
            var amount = 0.0;

            if (type == CodeLangExternalMarketVendor.cSpot)
            {
                if (Context.Cache.AccountInfo.TryGetBalance(asset, out var balance))
                {
                    amount = balance.Borrowed.ToDoubleOrDefault(0d);
                }

                return amount;
            }

            if (symbol != null)
            {
                var pair = Context.Cache.IsolatedMarginAccountInformation.Assets?.FirstOrDefault(x => x.Symbol == symbol.Id);

                if (pair != null)
                {
                    // Any asset that is not the pair's base asset is read from the quote side.
                    var balance = (pair.BaseAsset.Asset == asset ? pair.BaseAsset : pair.QuoteAsset);
                    amount = balance.Borrowed.ToDoubleOrDefault(0d);
                }
            }

            return amount;
        }

        /// <summary>
        /// Returns the provider entry for the asset, keyed by symbol id for isolated. It returns
        /// null when the provider has no entry or when the type is isolated with no symbol.
        /// </summary>
        private BinanceMaxBorrowable GetBorrowableBalance(string type, Symbol symbol, string asset)
        {
            BinanceMaxBorrowable balance = null;

            if (type == CodeLangExternalMarketVendor.cSpot)
            {
                MaxBorrowableProvider.TryGet(asset, out balance);
            }
            else if (symbol != null)
            {
                MaxBorrowableProvider.TryGet(symbol.Id, asset, out balance);
            }

            return balance;
        }

        /// <summary>
        /// Returns the cached balance used for repayment, looked up the same way as in
        /// GetMaxBorrowable, or null when nothing matches.
        /// </summary>
        private IBinanceMarginBalance GetRepayableBalance(string type, Symbol symbol, string asset)
        {
            if (type == CodeLangExternalMarketVendor.cSpot)
            {
                if (Context.Cache.AccountInfo.TryGetBalance(asset, out var balance))
                {
                    return balance;
                }
            }
            else if (symbol != null)
            {
                var pair = Context.Cache.IsolatedMarginAccountInformation.Assets?.FirstOrDefault(x => x.Symbol == symbol.Id);

                if (pair != null)
                {
                    return (pair.BaseAsset.Asset == asset ? pair.BaseAsset : pair.QuoteAsset);
                }
            }

            return null;
        }

        /// <summary>
        /// Maps a repay label name to the balance field it shows. decimal.MinValue stands for an
        /// unknown name or a null field, and callers skip the update when they receive it.
        /// </summary>
        private static decimal GetAvailableBalance(string balanceType, IBinanceMarginBalance balance)
        {
            var result = balanceType switch
            {
                CodeLangExternalMarketVendor.cAvailableTemplatePlaceholder => balance.Free,
                CodeLangExternalMarketVendor.cBorrowTemplatePlaceholder => balance.Borrowed,
                CodeLangExternalMarketVendor.cInterestTemplatePlaceholder => balance.Interest,
                CodeLangExternalMarketVendor.cDebtTemplatePlaceholder => balance.Debt,
                _ => null,
            };

            return result ?? decimal.MinValue;
        }

        /// <summary>
        /// Same shape as the borrow confirmation, using the localized repay question.
        /// </summary>
        private string RepayAssetItem_ConfirmationBuild(IList<SettingItem> settingItems)
        {
            if (!settingItems.TryGetAsset(out string asset)
                || !settingItems.TryGetAmount(out double amount))
            {
                return null;
            }

            return loc._(CodeLang.cRepayQuestion, null, CodeLang.cLocalizationContext) + ": " + amount.RoundToSignificant(asset, -8) + "?";
        }

        /// <summary>
        /// Mirrors BorrowAsset_Execute for repayment: a null transaction pushes nothing, and a
        /// non-null one pushes an info ticket with the rounded amount.
        /// </summary>
        private void RepayAsset_Execute(IList<SettingItem> settingItems)
        {
            if (!settingItems.TryGetAsset(out string asset)
                || !settingItems.TryGetAmount(out double amount))
            {
                return;
            }

            var type = settingItems.GetValue<string>(CodeLangExternalMarketVendor.cType);
            var symbol = settingItems.GetVisibleValue<Symbol>(CodeLang.cSymbol);

            var transaction = ApiClientSpecific.RepayAsync(
                new BinanceRepayQueryParams
                {
                    IsIsolated = type == CodeLangExternalMarketVendor.cIsolated,
                    Symbol = symbol?.Id,
                    Asset = asset,
                    Amount = (decimal)amount
                },
                BinanceRequestPriority.High, Context.ConnectionCancellation)
                .Sync(out _);

            if (transaction == null)
            {
                return;
            }

            PushMessage(MessageDealTicket.CreateInfoDealTicket(CodeLang.cRepay, CodeLangExternalMarketVendor.cRepaidAmountTemplatePlaceholder + amount.RoundToSignificant(asset, -8)));
        }

        /// <summary>
        /// Decides the isolated flag from every cached order, not only the requested ids. It calls
        /// the base once with false when any cached order is not isolated, and once with true when
        /// any is isolated. Example: one non-isolated and one isolated cached order give two base
        /// calls with the same ids; an empty cache gives none.
        /// </summary>
        private protected override void CancelOrders(string symbol, string[] orderIds, bool? isIsolated, CancellationToken token)
        {
            if (Context.Cache.Orders.Values.Any(x => x.IsIsolated != true))
            {
                base.CancelOrders(symbol, orderIds, false, token);
            }

            if (Context.Cache.Orders.Values.Any(x => x.IsIsolated == true))
            {
                base.CancelOrders(symbol, orderIds, true, token);
            }
        }

        #endregion

        #region Event handlers

        private void Repeater_LoadIsolatedAccountInformation_Callback(CancellationToken token)
        {
            // Returns without waiting; LoadIsolatedMarginAccountInformationCallback handles the
            // response when the request task completes.
            ApiClientSpecific.GetIsolatedMarginAccountInformationAsync(BinanceRequestPriority.Default, token)
                .ContinueWith(LoadIsolatedMarginAccountInformationCallback, token);
        }

        /// <summary>
        /// Repeater of tokens obtaining for user data streams (for executions).
        /// </summary>
        private void Repeater_LoadListenTokens_Callback(CancellationToken token)
        {
            // Passes no progress reporter. Only an error is logged; a cancellation that stops the
            // rebuild early is not logged.
            GetListenTokens(null, out var error, token);

            if (error == null)
            {
                return;
            }

            Core.Instance.Loggers.Log(error.ToString(), LoggingLevel.Trading);
        }

        private void Repeater_LoadAccountInformation_Callback(CancellationToken token)
        {
            // Uses the general client, and replaces the cached account info read by
            // GetCryptoAssetBalances, GetMaxBorrowable and GetRepayableBalance.
            ApiClient.GetAccountInformationAsync(BinanceRequestPriority.Default, token)
                .ContinueWith(task =>
                {
                    try
                    {
                        // Exceptions are swallowed so the repeater keeps running. A null result
                        // keeps the previous account info.
                        var accountInfo = task.Sync(out var error);

                        if (accountInfo == null)
                        {
                            return;
                        }

                        this.Context.Cache.AccountInfo = accountInfo;
                    }
                    catch
                    { }
                }, token);
        }

        /// <summary>
        /// Brings one newly seen isolated pair into use. It creates a listen token, stores it over
        /// any existing entry and subscribes its execution stream without waiting. A token error is
        /// only logged, and loading continues. It then fetches the pair's open orders, logs any
        /// error, and adds each order to the cache and pushes a message for it.
        /// </summary>
        private void LoadOpenOrders(BinanceIsolatedMarginAssetInfo pair)
        {
            var cancellationToken = Context.ConnectionCancellation;

            var listenToken = ApiClientSpecific.CreateListenTokenAsync(pair.Symbol, true, BinanceRequestPriority.High, cancellationToken)
                .Sync(out var tokenError);

            if (tokenError != null)
            {
                // We could ignore this exception cause it's not really important.
                Core.Instance.Loggers.Log($"{CodeLangExternalMarketVendor.cToken} {tokenError}", LoggingLevel.Info);
            }

            if (listenToken != null)
            {
                listenTokensBySymbol[pair.Symbol] = listenToken;

                this.Subscribe(new[]
                {
                    new StreamMetadata
                    {
                        Name = listenToken.Token,
                        Topic = CodeLangExternalMarketVendor.cExecutionUpdate,
                    }
                }, null);
            }

            var pairCurrentOpenOrders = ApiClient.GetCurrentOpenOrdersAsync(pair.Symbol, true, priority: BinanceRequestPriority.High, cancellationToken)
                .Sync(out var error);

            if (error != null)
            {
                Core.Instance.Loggers.Log($"{CodeLangExternalMarketVendor.cToken} {error}", LoggingLevel.Info);
            }

            if (pairCurrentOpenOrders == null)
            {
                return;
            }

            foreach (var order in pairCurrentOpenOrders)
            {
                this.Context.Cache.Orders.Add(order.OrderId.ToString(), order);

                var message = Factory.Build(order);
                this.PushMessage(message);
            }
        }

        private protected override void ProcessMessage(StreamMetadata stream, object message)
        {
            if (message is BinanceExecution execution)
            {
                // Overwrites the flag on every execution: true only when the stream name equals
                // one of the isolated listen tokens, false for all other streams.
                execution.IsIsolated = listenTokensBySymbol.Values.Any(x => x.Token == stream.Name);
            }

            base.ProcessMessage(stream, message);
        }

        /// <summary>
        /// Handles the isolated account response from the 10-second repeater. A null response or
        /// asset list keeps the previous cache. Otherwise it replaces the cache, pushes an account
        /// message, pushes a symbol message for each isolated pair known in the symbol cache, and
        /// loads orders and a stream for each pair not present before.
        /// </summary>
        private void LoadIsolatedMarginAccountInformationCallback(Task<BinanceResponse<BinanceIsolatedMarginAccountInformation>> task)
        {
            var isolatedAccountInfo = task.Sync(out var error);

            if (isolatedAccountInfo?.Assets == null)
            {
                return;
            }

            // The previous symbols must be captured before the cache is replaced, or the
            // difference would always be empty. Example: previous A and B with incoming B and C
            // gives C as the only new pair.
            var exists = Context.Cache.IsolatedMarginAccountInformation.Assets?.Select(x => x.Symbol).ToArray() ?? Array.Empty<string>();
            var incomings = isolatedAccountInfo.Assets.Select(x => x.Symbol).ToArray();
            var newly = incomings.Except(exists).ToArray();

            Context.Cache.IsolatedMarginAccountInformation = isolatedAccountInfo;

            var message = Factory.Build();
            this.PushMessage(message);

            foreach (var pair in isolatedAccountInfo.Assets)
            {
                if (Context.Cache.Symbols.TryGetValue(pair.Symbol, out var symbol))
                {
                    message = Factory.Build(symbol);
                    SymbolVendor.PushMessage(message);
                }
            }

            foreach (var item in newly)
            {
                // Looks the pair up in the cache just replaced, which holds every incoming symbol,
                // so each new symbol is found.
                var pair = Context.Cache.IsolatedMarginAccountInformation.Assets.FirstOrDefault(x => x.Symbol == item);

                if (pair != null)
                {
                    LoadOpenOrders(pair);
                }
            }
        }

        #endregion
    }
}
