using Metadata2;
using ProtoBuf;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using TradeRouting2;
using TradingAccount2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Settings.OTP;
using UserSession2;
using WebAPI2;
using WebSocket4Net;

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            this.CheckLicenceMultiAssetVendor();
            string username = string.Empty;
            string password = string.Empty;
            string OTP = string.Empty;
            SettingItem item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_USER);
            if (item != null)
            {
                username = item.Value.ToString();
            }
            this.cachedUserName = username;
            if (string.IsNullOrEmpty(username))
            {
                return ConnectionResult.CreateFail(loc._("User name is empty."));
            }

            item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_PASSWORD);
            if (item != null && item.Value is PasswordHolder passwordHolder)
            {
                password = passwordHolder.Password;
            }
            if (string.IsNullOrEmpty(password))
            {
                return ConnectionResult.CreateFail(loc._("Password is empty."));
            }

            bool isLive = false;
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", CONNECTION);
            if (item != null && item.Value is SelectItem selectItem && selectItem.Value is string selectedConnection)
            {
                isLive = selectedConnection == CONNECTION_REAL;
            }
            this.cachedIsLive = isLive;

            bool useOTP = false;
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_NAME_USE_OTP);
            if (item != null)
            {
                useOTP = (bool)item.Value;
            }
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_NAME_SHOW_EXPIRED_SYMBOLS);
            if (item != null)
            {
                this.showExpiredSymbols = (bool)item.Value;
            }
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_INCLUDE_OFF_MARKET_TRADES);
            if (item != null)
            {
                this.includeOffMarketTrades = (bool)item.Value;
            }
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_LIVE_API_URL);
            if (item != null)
            {
                this.apiLiveURL = (string)((SelectItem)item.Value).Value;
            }
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_SERVER_CULCULATION_GREEKS);
            if (item != null)
            {
                this.serverSideCalculatedGreeks = (bool)item.Value;
            }

            if (useOTP)
            {
                item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", SETTING_OTP);
                if (item is SettingItemOTP otpSetting && otpSetting.Value is OTPHolder otpHolder)
                {
                    using (ManualResetEvent resetEvent = new(false))
                    {
                        otpHolder.Callback = () =>
                        {
                            OTP = otpHolder.OTPValue;
                            _ = resetEvent.Set();
                        };
                        otpHolder.RequestOTP("Enter OTP:", SETTING_OTP);
                        _ = WaitHandle.WaitAny(new WaitHandle[]
                        {
                            resetEvent,
                            connectRequestParameters.CancellationToken.WaitHandle
                        });
                    }
                }
                if (string.IsNullOrEmpty(OTP))
                {
                    return ConnectionResult.CreateFail("OTP is empty");
                }
            }

            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTING_NAME_REQUEST_CONTINUATION_HISTORY);
            if (item != null)
            {
                this.requestContinueationHistory = (bool)item.Value;
            }

            item = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SETTINGITEM_ENABLE_MBO_MODE);
            if (item != null)
            {
                object value = item.Value;
                if (value is bool b)
                {
                    bool enableMbo = b;
                    this.enableMbo = enableMbo;
                }
            }

            if (connectRequestParameters.CancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateFail("Operation was canceled");
            }

            List<SettingItem> additionalSettings = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup")?.Value as List<SettingItem>;
            string[] subscriptionScopes = additionalSettings?.Where(x => x.Name != SETTING_LIVE_API_URL).Cast<SettingItemBoolean>().Where(x => (bool)x.Value).Select(x => x.Name).ToArray() ?? Array.Empty<string>();
            this.symbolSearchFileWrapper.Connect(subscriptionScopes, connectRequestParameters.ConnectionId, connectRequestParameters.ConnectingProgress, connectRequestParameters.CancellationToken);

            if (connectRequestParameters.CancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateFail("Operation was canceled");
            }

            connectRequestParameters.ConnectingProgress?.Report("Connect to socket");
            UriBuilder uriBuilder = new()
            {
                Scheme = "wss",
                Host = isLive ? this.apiLiveURL : API_DEMO_URL,
                Port = 443
            };

            this.webSocketStream = new WebSocket(WebSocketUrl ?? uriBuilder.Uri.ToString());
            this.webSocketStream.Error += this.WebSocketStream_Error;
            this.webSocketStream.DataReceived += this.WebSocketStream_DataReceived;
            this.webSocketStream.Open();

            TimeSpan timeout = TimeSpan.FromSeconds(30);
            Stopwatch stopwatch = Stopwatch.StartNew();
            while (this.webSocketStream.State == WebSocketState.Connecting)
            {
                if (connectRequestParameters.CancellationToken.IsCancellationRequested)
                {
                    return ConnectionResult.CreateFail("Operation was cancelled");
                }
                if (stopwatch.Elapsed > timeout)
                {
                    break;
                }
            }

            stopwatch.Stop();
            if (this.webSocketStream.State != WebSocketState.Open)
            {
                return ConnectionResult.CreateFail("Server does not respond");
            }

            bool dropConcurrentSession = true;
            item = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", SETTING_NAME_DROP_CONCURRENT_SESSION);
            if (item != null)
            {
                dropConcurrentSession = (bool)item.Value;
            }

            ClientMsg logonMsg = new()
            {
                Logon = new Logon
                {
                    UserName = username,
                    Password = password,
                    ClientAppId = "YOUR_CLIENT_APP_ID",
                    PrivateLabel = "Northwind",
                    ClientVersion = "1.0",
                    ProtocolVersionMajor = 2,
                    ProtocolVersionMinor = 220,
                    MaxCollapsingLevel = 3,
                    DropConcurrentSession = dropConcurrentSession
                }
            };
            if (useOTP)
            {
                logonMsg.Logon.OneTimePassword = OTP;
            }

            this.SendMessage(logonMsg);
            this.lastLogonResult = null;
            stopwatch.Restart();

            do
            {
                if (connectRequestParameters.CancellationToken.IsCancellationRequested)
                {
                    return ConnectionResult.CreateFail("Operation was cancelled");
                }

                if (this.lastLogonResult != null)
                {
                    if (this.lastLogonResult.result_code == 0)
                    {
                        this.baseTime = DateTimeOffset.ParseExact(this.lastLogonResult.BaseTime, BASE_TIME_PATTERN, CultureInfo.InvariantCulture).DateTime;
                        stopwatch.Stop();
                        return new ConnectionResult();
                    }
                    return ConnectionResult.CreateFail(this.lastLogonResult.TextMessage);
                }
            } while (stopwatch.Elapsed <= timeout);

            return ConnectionResult.CreateFail("Timeout");
        }

        public override void Disconnect()
        {
            if (this.webSocketStream != null)
            {
                ClientMsg logoffMsg = new() { Logoff = new Logoff() };
                this.SendMessage(logoffMsg);
                this.webSocketStream.Close();
                this.webSocketStream.DataReceived -= this.WebSocketStream_DataReceived;
                this.webSocketStream.Dispose();
                this.webSocketStream = null;
            }
            base.Disconnect();
        }

        public override PingResult Ping()
        {
            if (this.webSocketStream == null || this.webSocketStream.State != WebSocketState.Open)
            {
                return PingResult.Disconnected();
            }

            int pingId = Interlocked.Increment(ref this.requestId);
            ResponseWaiter<Pong> responseWaiter = new ResponseWaiter<Pong>(pingId);
            _ = this.requestsCache[pingId] = responseWaiter;

            ClientMsg pingMsg = new()
            {
                Ping = new Ping
                {
                    PingUtcTime = (long)Core.Instance.TimeUtils.DateTimeUtcNow.Subtract(this.baseTime).TotalMilliseconds,
                    Token = pingId.ToString()
                }
            };
            this.SendMessage(pingMsg);

            if (!responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30)) || responseWaiter.Response == null)
            {
                return PingResult.Disconnected();
            }

            return new PingResult
            {
                RoundTripTime = responseWaiter.Elapsed
            };
        }

        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);
            ClientMsg clientMsg = new();
            clientMsg.TradeSubscriptions.Add(new TradeSubscription
            {
                Id = (uint)Interlocked.Increment(ref this.requestId),
                publication_type = (uint)TradeSubscriptionType.Account,
                Subscribe = true,
                MatchIntradayFirst = false,
                SubscriptionScopes = new uint[] { (uint)SubscriptionScope.Positions },
                AccountSummaryParameters = new AccountSummaryParameters
                {
                    RequestedFields = typeof(AccountSummaryStatus).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                        .SelectMany(p => p.GetCustomAttributes(false)).OfType<ProtoMemberAttribute>()
                        .Where(pa => !pa.Name.Equals("deleted", StringComparison.InvariantCultureIgnoreCase))
                        .Select(pa => (uint)pa.Tag)
                        .ToArray()
                }
            });
            this.SendMessage(clientMsg);

            ResponseWaiter<List<ContributorMetadataReport>> metadataWaiter = new((long)Interlocked.Increment(ref this.requestId))
            {
                Response = new List<ContributorMetadataReport>()
            };
            _ = this.requestsCache[metadataWaiter.RequestId] = metadataWaiter;
            clientMsg = new ClientMsg();
            clientMsg.InformationRequests.Add(new InformationRequest
            {
                Id = (uint)metadataWaiter.RequestId,
                ContributorMetadataRequest = new ContributorMetadataRequest()
            });
            this.SendMessage(clientMsg);

            this.connectedTime = DateTime.UtcNow;

            if (metadataWaiter.WaitForResponse(TimeSpan.FromMinutes(5), token))
            {
                this.contributorMetadataCache = metadataWaiter.Response.SelectMany(x => x.ContributorMetadatas).Where(x => !x.Deleted).ToDictionary(x => x.ContributorId, x => x);
            }
        }

        private void ProcessPing(Ping ping)
        {
            _ = Task.Factory.StartNew(() =>
            {
                this.SendMessage(new ClientMsg
                {
                    Pong = new Pong
                    {
                        Token = ping.Token,
                        PingUtcTime = ping.PingUtcTime,
                        PongUtcTime = (long)Core.Instance.TimeUtils.DateTimeUtcNow.Subtract(this.baseTime).TotalMilliseconds
                    }
                });
            });
        }

#if amp_mitano_licences
		[Conditional("amp_mitano_licences")]
		public static void ReportLoginUserAuditAmp(string userName, bool isLive, bool fromAllowedFCMId, CancellationToken cancellationToken)
		{
			try
			{
				var env = fromAllowedFCMId ? "Northwind" : "NorthwindSimulation";
				var umgr = new UsersAuditManager("https://gateway.accounts.example/", "QuareviaConnection", "YOUR_API_KEY");
				umgr.SendUserInfo(userName, isLive, env, cancellationToken);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}
#endif

        public override IList<MessageRule> GetRules(CancellationToken token)
        => new List<MessageRule>
        {
            new MessageRule {Name = "Allow partial close position", Value = false},
            new MessageRule {Name = "Allow SL", Value = true},
            new MessageRule {Name = "Allow TP", Value = true},
            new MessageRule {Name = "Allow SL Trailing", Value = false},
            new MessageRule {Name = "ALLOW_MULTI_SL_TP", Value = true},
            new MessageRule {Name = "Allow change to market", Value = true},
            new MessageRule {Name = "DEFAULT_SHOW_STRIKES_COUNT", Value = 16},
            new MessageRule {Name = "Allow group orders", Value = true},
            new MessageRule {Name = "Allow New OCO", Value = true},
            new MessageRule {Name = "Allow Link OCO", Value = true},
            new MessageRule {Name = "PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID", Value = true},
            new MessageRule {Name = "Allow export", Value = false},
            new MessageRule {Name = "Allow CancelAllOpenOrdersOnAccount", Value = true},
            new MessageRule {Name = "Allow CancelAllOpenOrdersOnSymbolAndAccount", Value = true},
            new MessageRule {Name = "Allow FlattenAccount", Value = true},
            new MessageRule { Name = "LEVEL2_IS_AGGREGATED", Value = !this.enableMbo }
        };

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            ResponseWaiter<CurrencyRatesReport> responseWaiter = new((long)Interlocked.Increment(ref this.requestId));
            _ = this.requestsCache[responseWaiter.RequestId] = responseWaiter;
            ClientMsg currencyRequestsMsg = new();
            currencyRequestsMsg.InformationRequests.Add(new InformationRequest
            {
                Id = (uint)responseWaiter.RequestId,
                CurrencyRatesRequest = new CurrencyRatesRequest()
            });
            this.SendMessage(currencyRequestsMsg);
            bool hasResponse = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30), token);

            _ = this.requestsCache.TryRemove(responseWaiter.RequestId, out _);
            if (!hasResponse)
            {
                return new List<MessageAsset>();
            }

            CurrencyRatesReport currencyRatesReport = responseWaiter.Response;
            return currencyRatesReport.BrokerageCurrencyRates == null
                ? new List<MessageAsset>()
                : !currencyRatesReport.BrokerageCurrencyRates.Any()
                ? (IList<MessageAsset>)new List<MessageAsset>()
                : currencyRatesReport.BrokerageCurrencyRates[0].CurrencyRates.Select(item =>
                    new MessageAsset
                    {
                        Id = item.Currency,
                        Name = item.Currency,
                        MinimumChange = Math.Pow(0.1, item.DecimalPlaces)
                    })
                    .ToList();
        }
    }
}
