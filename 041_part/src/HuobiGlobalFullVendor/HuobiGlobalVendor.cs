/*
 * Builds an inner vendor from the connection settings and then hands nearly every platform call to
 * it. The simple option gives a composite of up to four non-trading connectors (spot, derivatives,
 * linear swaps, reverse swaps). The advanced option gives a trading composite that also carries an
 * application id, an access token and history options. GetVendorMetaData defines the settings
 * tree, and Connect reads values from it by group and item name. Connect must run before the other
 * overrides, and the messages the inner vendor raises are pushed through this vendor until
 * Disconnect detaches the handler.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor
{
   public partial class HuobiGlobalVendor : Vendor
   {
      /// <summary>
      /// Stays null until Connect reaches the simple or advanced branch, and is replaced on each
      /// such call. Overrides that use a null-conditional call return null while it is unset; the
      /// others call it directly and so expect Connect to have set it.
      /// </summary>
      private Vendor _vendor;

      /// <summary>
      /// Runs once, before any static member of this type is used or any instance is created. Both
      /// assemblies are loaded first and only then registered together with the resolver.
      /// </summary>
      static HuobiGlobalVendor()
      {
         //
         // NOTE: This is an important step - you need to load external assemblies BEFORE you call any methods for Vendor API
         //       In other cases you will receive exceptions like being unable to load assembly of file not found.
         //
         AssemblyHandler.LoadAssemblyByPath(typeof(Core).Assembly.Location);
         AssemblyHandler.LoadAssemblyByPath(typeof(HuobiGlobalVendor).Assembly.Location);

         AssemblyResolver.Register(typeof(Core).Assembly, typeof(HuobiGlobalVendor).Assembly);
      }

      /// <summary>
      /// The platform receives delegates rather than values, so each call to
      /// GetConnectionParameters builds a fresh settings tree with new SelectItem and relation
      /// objects.
      /// </summary>
      public static VendorMetaData GetVendorMetaData()
      {
         return new VendorMetaData()
         {
            VendorName = nameof(HuobiGlobalVendor),
            GetDefaultConnections = () =>
            {
               // Exactly one default connection is offered, with a logo path relative to the
               // vendor folder and one help link.
               return new List<ConnectionInfo>()
               {
                  CreateDefaultConnectionInfo(typeof(HuobiGlobalVendor).Assembly, nameof(HuobiGlobalVendor), nameof(HuobiGlobalVendor), $@"Vendors\{nameof(HuobiGlobalVendor)}\Images\huobi-global_logo_256x256.png",
                     links: new List<ConnectionInfoLink>()
                     {
                        new ConnectionInfoLink()
                        {
                           Text = "Huobi API - Getting API Keys",
                           URL = "https://www.htx.com/en-us/support/34143361036162?language=en-us"
                        }
                     }
                  )
               };
            },
			GetConnectionParameters = () =>
			{
				// Wizard
				SelectItem simple = new SelectItem(UIElementOption.simple, UIElementOption.simple);
				SelectItem advanced = new SelectItem(UIElementOption.advanced, UIElementOption.advanced);
				// ApplicationId and AccessToken share this relation, which ties their enabled
				// state to the CONNECTION radio item holding the advanced choice.
				SettingItemRelation relationIfAdvancedTerminal = new SettingItemRelationEnability(Vendor.CONNECTION,
					new object[] { advanced });

				// The spot, derivative and swap switchers, the account strings and the two
				// selectors all use connectionSeparator. Only the two history booleans use
				// loadHistorySeparator.
				SettingItemSeparatorGroup connectionSeparator = new SettingItemSeparatorGroup("Basic terminal connection Settings", 100);
				SettingItemSeparatorGroup loadHistorySeparator = new SettingItemSeparatorGroup("Load account history", 200);

				// The group names and item names here are the exact paths Connect reads, for
				// example "Additional Connections" then "UseSpotCrypto". If one is renamed here
				// but not in Connect, Connect silently falls back to its defaults, or fails for
				// the CONNECTION radio, ApplicationId and AccessToken.
				return new List<SettingItem>()
				{
					// Default connection used in Extended Blotter
					new SettingItemGroup(nameof(Vendor.CONNECTION), new List<SettingItem>()
					{
						new SettingItemRadioLocalized(Vendor.CONNECTION, simple, new List<SelectItem>() { simple, advanced }, 0),
						new SettingItemString("ApplicationId","", 0)
						{
							Text = loc.key("Application"),
							Relation = relationIfAdvancedTerminal
						},
						new SettingItemPassword("AccessToken", new PasswordHolder("", true, "Real trading platform, not Mock"), 0)
						{
							Text = loc.key("AccessToken"),
							Relation = relationIfAdvancedTerminal
						}
					}, 0),

					// Additional connections
					new SettingItemGroup("Additional Connections", new List<SettingItem>()
					{
						new SettingItemBooleanSwitcher("UseSpotCrypto", true, 0)
						{
							Text = loc.key("Connect as Spot"),
							SeparatorGroup = connectionSeparator,
						},
						new SettingItemBooleanSwitcher("UseDerivativesCrypto", true, 0)
						{
							Text = loc.key("Derivatives Connection"),
							SeparatorGroup = connectionSeparator
						},
						new SettingItemBooleanSwitcher("UseLinearSwaps", true, 0)
						{
							Text = loc.key("UseLinearSwaps"),
							SeparatorGroup = connectionSeparator
						},
						new SettingItemBooleanSwitcher("UseReverseSwaps", true, 0)
						{
							Text = loc.key("UseReverseSwaps"),
							SeparatorGroup = connectionSeparator
						},

						new SettingItemString("SpotAccountId", "VALUE", 0)
						{
							Text = loc.key("SpotAccountId"),
							SeparatorGroup = connectionSeparator,
						},
						new SettingItemString("DerivAccount", "USDT", 0)
						{
							Text = loc.key("Derivatives accounts"),
							SeparatorGroup = connectionSeparator
						},

						new SettingItemSelector("AccessKeyId","", new string[] { "", "From API" }, 0)
						{
							// Connect reads this value as a string and passes it only to the spot
							// URI builder.
							Text = loc._("Access Key (leave blank to generate new)"),
							SeparatorGroup = connectionSeparator
						},
						new SettingItemSelector("SenderCompId", "", new string[] { "", "From API" , "From API_"}, 0)
						{
							// Connect passes this value to the futures URI builder and to both
							// swap URI builders.
							Text =  loc._("Sender CompId (leave blank to generate new)"),
							SeparatorGroup = connectionSeparator
						},

						new SettingItemBoolean("NewTradesDetection", false, 0)
						{
							Text = loc.key("Downloading the history of specified depth"),
							SeparatorGroup= loadHistorySeparator
						},
						new SettingItemBoolean("LoadUserOrdersHistory", false, 0)
						{
							Text = loc.key("Load orders history"),
							SeparatorGroup = loadHistorySeparator
						}
					}, 0),
				};
			}
		};
      }
      #region Vendor: Connection / Initialization
      /// <summary>
      /// The steps run in this order: network check, connection type, the four connection switches,
      /// then common strings, then the branch-specific build. Every early return happens before
      /// _vendor is assigned, so a failed attempt leaves the previous inner vendor and its handler
      /// as they were.
      /// </summary>
      public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
      {
         // Fails before any settings are read when the operating system reports no available
         // network interface.
         if (!NetworkInterface.GetIsNetworkAvailable())
         {
            return ConnectionResult.CreateFail(loc._("Internet connection is not available"), null);
         }

         var cfg = connectRequestParameters.ConnectionSettings;

         //
         // Wizard / Advanced / Simple
         //         
         SettingItem ct = cfg.GetItemByPath(new string[] { nameof(Vendor.CONNECTION), Vendor.CONNECTION });
         // Fails both when the radio item is absent and when its value is not a SelectItem. The
         // pattern variable connectionUIOption is used later to pick the branch.
         if (ct == null || !(ct.Value is SelectItem connectionUIOption))
         {
            return ConnectionResult.CreateFail(loc._("Please, select connection type"), null);
         }

         //
         // Additional connections
         //
         bool useSpotCrypto = true;
         // Each of the four switches defaults to true when its item is absent. When the item is
         // present, the cast expects its value to be a bool.
         ct = cfg.GetItemByPath(new string[] { "Additional Connections", "UseSpotCrypto" });
         if (ct != null)
         {
            useSpotCrypto = (bool)ct.Value;
         }

         bool useDerivativesCrypto = true;
         ct = cfg.GetItemByPath(new string[] { "Additional Connections", "UseDerivativesCrypto" });
         if (ct != null)
         {
            useDerivativesCrypto = (bool)ct.Value;
         }

         // swap connection
         bool useLinearSwaps = true;
         ct = cfg.GetItemByPath(new string[] { "Additional Connections", "UseLinearSwaps" });
         if (ct != null)
         {
            useLinearSwaps = (bool)ct.Value;
         }

         bool useReverseSwaps = true;
         ct = cfg.GetItemByPath(new string[] { "Additional Connections", "UseReverseSwaps" });
         if (ct != null)
         {
            useReverseSwaps = (bool)ct.Value;
         }

         // Fails only when all four switches are off. Any single true value is enough to go on;
         // for example, spot alone builds a one-connector composite.
         if(!useDerivativesCrypto && !useSpotCrypto && !useLinearSwaps && !useReverseSwaps)
         {
            return ConnectionResult.CreateFail(loc._("At least one of these connections (Derivatives or Spot or Swap) must be chosen in the settings"), null);
         }

         // The first argument is the fallback and the array is the path. With no VendorName item,
         // nameOfVendor becomes "HuobiGlobalVendor", and it is passed to every URI builder.
         string nameOfVendor = cfg.GetValueOrDefault<string>(nameof(HuobiGlobalVendor), new string[] { nameof(VendorMetaData.VendorName) });
         string accessKeyId = cfg.GetValueOrDefault<string>("", new string[] { "Additional Connections", "AccessKeyId" });
         string senderCompId = cfg.GetValueOrDefault<string>("", new string[] { "Additional Connections", "SenderCompId" });

         // The branch is picked by comparing the selected item's value as a string with the two
         // option strings used to build the radio.
         var uiOption = connectionUIOption.Value.ToString();
         {
            if (uiOption == UIElementOption.simple)
            {
               // Connectors are added in a fixed order (spot, futures, linear swap, reverse swap),
               // so the array handed to the composite keeps that order whichever subset is
               // enabled.
               List<AbstractConnector> abstractConnectors = new List<AbstractConnector>();

               if (useSpotCrypto)
               {
                  // The simple branch passes null for both the application id and the token, so
                  // these connections carry no trading credentials.
                  var connector = new HuobiSpotConnector(new HuobiApiConnection(Settings.SpotURI(nameOfVendor, accessKeyId, null, null)));
                  abstractConnectors.Add(connector);
               }

               if (useDerivativesCrypto)
               {
                  var connector = new HuobiFuturesConnector(new HuobiApifConnection(Settings.FuturesURI(nameOfVendor, senderCompId, null, null)));
                  abstractConnectors.Add(connector);
               }

               if (useLinearSwaps)
               {
                  var connector = new HuobiSwapConnector(new HuobiApisConnection(Settings.SwapLinearURI(nameOfVendor, senderCompId, null, null)));
                  abstractConnectors.Add(connector);
               }

               if (useReverseSwaps)
               {
                  var connector = new HuobiSwapReverseConnector(new HuobiApiiConnection(Settings.SwapInverseURI(nameOfVendor, senderCompId, null, null)));
                  abstractConnectors.Add(connector);
               }

               // The composite keeps only the connectors whose switches were on.
               _vendor = new HuobiConnectors(abstractConnectors.ToArray());
            }
            else if (uiOption == UIElementOption.advanced)
            {
               // connectionOptions collects the two history flags and the derivative account name,
               // and it is handed to the trading composite together with the connectors.
               ConnectionOptions connectionOptions = new ConnectionOptions();
               List<AbstractConnector> abstractConnectors = new List<AbstractConnector>();

               // extended
               string applicationId = string.Empty;
               ct = cfg.GetItemByPath(new string[] { nameof(Vendor.CONNECTION), "ApplicationId" });
               if (ct != null && ct.Value != null)
               {
                  applicationId = ct.Value.ToString();
               }

               // A missing or empty application id fails here, before the token, the history flags
               // or the accounts are read.
               if (string.IsNullOrEmpty(applicationId))
               {
                  return ConnectionResult.CreateFail(loc._("Please, select Access Key or generate new, following to instructions"), null);
               }

               string accessToken = string.Empty;
               ct = cfg.GetItemByPath(new string[] { nameof(Vendor.CONNECTION), "AccessToken" });
               if (ct != null && ct.Value != null)
               {
                  // The token is the Password of the stored PasswordHolder. Its null-conditional
                  // chain yields null rather than throwing when Password is null.
                  accessToken = ((PasswordHolder)ct.Value)?.Password?.ToString();
               }

               ct = cfg.GetItemByPath(new string[] { "Additional Connections", "NewTradesDetection" });
               // The type pattern leaves the option at its own default when the item is absent or
               // its value is not a bool. The same applies to LoadUserOrdersHistory below.
               if (ct?.Value is bool bl)
               {
                  connectionOptions.LoadUserTradesHistory = bl;
               }

               ct = cfg.GetItemByPath(new string[] { "Additional Connections", "LoadUserOrdersHistory" });
               if (ct?.Value is bool blv)
               {
                  connectionOptions.LoadUserOrdersHistory = blv;
               }

               // This fallback matches the setting's default, so the result is the same whether
               // the item is absent or left untouched.
               string account = "VALUE";
               ct = cfg.GetItemByPath(new string[] { "Additional Connections", "SpotAccountId" });
               if (ct?.Value is string bl1)
               {
                  account = bl1.ToString();
               }

               ct = cfg.GetItemByPath(new string[] { "Additional Connections", "DerivAccount" });
               // A null or non-string value falls back to "USDT", the same as the setting's
               // default.
               var derivativeAccount = ct?.Value as string;
               if (derivativeAccount != null)
               {
                  connectionOptions.DerivativeAccountName = derivativeAccount;
               }
               else
                  connectionOptions.DerivativeAccountName = "USDT";

               // An empty or null token fails here. The settings above have already been read, but
               // no connector has been created yet.
               if (string.IsNullOrEmpty(accessToken))
               {
                  return ConnectionResult.CreateFail(loc._("Please, select Client Order Id or generate new, following to instructions"), null);
               }

               if (useSpotCrypto)
               {
                  // Only the spot trading connector receives the spot account id; the derivative
                  // account travels inside connectionOptions instead.
                  var connector = new HuobiSpotTradingConnector(new HuobiTradingApiConnection(Settings.SpotURI(nameOfVendor, accessKeyId, applicationId, accessToken)), account);
                  abstractConnectors.Add(connector);
               }

               if (useDerivativesCrypto)
               {
                  var connector = new HuobiFuturesTradingConnector(new HuobiTradingApifConnection(Settings.FuturesURI(nameOfVendor, senderCompId, applicationId, accessToken)));
                  abstractConnectors.Add(connector);
               }

               if (useLinearSwaps)
               {
                  var connector = new HuobiSwapTradingConnector(new HuobiTradingApisConnection(Settings.SwapLinearURI(nameOfVendor, senderCompId, applicationId, accessToken)));
                  abstractConnectors.Add(connector);
               }

               if (useReverseSwaps)
               {
                  var connector = new HuobiSwapReverseTradingConnector(new HuobiTradingApiiConnection(Settings.SwapInverseURI(nameOfVendor, senderCompId, applicationId, accessToken)));
                  abstractConnectors.Add(connector);
               }

               // This assignment replaces any previous inner vendor without detaching that
               // vendor's handler or disconnecting it.
               _vendor = new HuobiTradingConnectors(connectionOptions, abstractConnectors.ToArray());
            }
            else
            {
               // This is reached for any selected value other than the two option strings.
               return ConnectionResult.CreateFail("UI option is wrong", null);
            }

            // The handler is attached before the inner Connect runs, so messages raised during
            // connection already reach PushMessage.
            _vendor.NewMessage += Connector_OnNewVendorMessage;
            // The inner vendor's result, success or failure, is returned unchanged.
            return _vendor.Connect(connectRequestParameters);
         }
      }
      /// <summary>
      /// Does nothing when Connect never assigned an inner vendor.
      /// </summary>
      public override void OnConnected(CancellationToken token)
      {
         _vendor?.OnConnected(token);
      }
      public override void Disconnect()
      {
         if (_vendor != null)
         {
            // The handler is detached before the inner disconnect, so messages raised while
            // disconnecting are not forwarded. _vendor itself keeps its reference afterwards.
            _vendor.NewMessage -= Connector_OnNewVendorMessage;
            _vendor.Disconnect();
         }

         // Runs whether or not an inner vendor exists.
         base.Disconnect();
      }
      /// <summary>
      /// Calls the inner vendor directly, so it expects Connect to have assigned one.
      /// </summary>
      public override PingResult Ping()
      {
         return _vendor.Ping();
      }

      #endregion

      #region Vendor: Trading accounts: Manager, List

      /// <summary>
      /// Rules, accounts, balances, symbols, symbol types, assets and exchanges are all called
      /// directly on the inner vendor with the caller's token.
      /// </summary>
      public override IList<MessageRule> GetRules(CancellationToken token)
      {
         return _vendor.GetRules(token);
      }
      public override IList<MessageAccount> GetAccounts(CancellationToken token)
      {
         return _vendor.GetAccounts(token);
      }

      #endregion

      #region Vendor: Account Balances => Open Positions

      public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
      {
         return _vendor.GetCryptoAssetBalances(token);
      }

      #endregion

      #region Vendor: Data Structure: Info

      public override IList<MessageSymbol> GetSymbols(CancellationToken token)
      {
         return _vendor.GetSymbols(token);
      }

      public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
      {
         return _vendor.GetSymbolTypes(token);
      }
      public override IList<MessageAsset> GetAssets(CancellationToken token)
      {
         return _vendor.GetAssets(token);
      }
      public override IList<MessageExchange> GetExchanges(CancellationToken token)
      {
         return _vendor.GetExchanges(token);
      }

      #endregion

      #region Vendor: Trading operations

      /// <summary>
      /// This override and the trading overrides below return null while no inner vendor exists.
      /// </summary>
      public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
      {
         return _vendor?.GetAllowedOrderTypes(token);
      }
      public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
      {
         return _vendor?.GetPendingOrders(token);
      }
      public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
      {
         return _vendor?.GetPositions(token);
      }
      public override PnL CalculatePnL(PnLRequestParameters parameters)
      {
         return _vendor?.CalculatePnL(parameters);
      }
      public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
      {
         return _vendor?.PlaceOrder(parameters);
      }
      public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
      {
         return _vendor?.ModifyOrder(parameters);
      }
      public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
      {
         return _vendor?.CancelOrder(parameters);
      }
      public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
      {
         return _vendor?.ClosePosition(parameters);
      }
      /// <summary>
      /// Returns null when no inner vendor exists and also when the inner vendor does not implement
      /// IBalanceCalculatorFactory.
      /// </summary>
      protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
      {
         return (_vendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
      }

      #endregion

      #region Vendor: Data Structure: Live

      /// <summary>
      /// Subscribe and unsubscribe go directly to the inner vendor and return nothing, so any
      /// outcome is up to it.
      /// </summary>
      public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
      {
         _vendor.SubscribeSymbol(parameters);
      }
      public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
      {
         _vendor.UnSubscribeSymbol(parameters);
      }

      #endregion

      #region Vendor: Data Structure: History

      /// <summary>
      /// Returns null before Connect, while LoadHistory below calls the inner vendor directly.
      /// </summary>
      public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
      {
         return _vendor?.GetHistoryMetadata(cancelationToken);
      }

      public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
      {
         return _vendor.LoadHistory(requestParameters);
      }

      #endregion

      #region Vendor: Data structure Trades and Orders history

      /// <summary>
      /// Trade metadata, trades and order history each return null while no inner vendor exists.
      /// </summary>
      public override TradesHistoryMetadata GetTradesMetadata()
      {
         return _vendor?.GetTradesMetadata();
      }

      public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
      {
         return _vendor?.GetTrades(parameters);
      }

      public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
      {
         return _vendor?.GetOrdersHistory(parameters);
      }

      #endregion
      /// <summary>
      /// Ignores the sender and re-pushes only e.Message, so messages from every inner connector
      /// reach the platform as if this vendor raised them.
      /// </summary>
      private void Connector_OnNewVendorMessage(object sender, VendorEventArgs e)
      {
         PushMessage(e.Message);
      }
   }
}
