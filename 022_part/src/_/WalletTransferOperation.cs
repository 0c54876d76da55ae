/*
 * Moves funds between the spot wallet and the USDT- and coin-margined futures wallets, driven by
 * platform setting items. Three balance sources each lazily build a client for their own endpoint
 * and read account balances through an UpdatableDataSource. An integer direction from 1 to 4 picks
 * two sources, whose shared assets fill the asset selector. It also picks one source, whose
 * available balance becomes the amount's maximum. FillAssets, FillAmount and Update fill those
 * items on background tasks. BuildConfirmation formats the prompt text. Execute sends the transfer
 * through the spot client and reports the outcome to the message handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace 낙
{
	internal class WalletTransferOperation
	{
		private abstract class BalanceSource
		{
			/// <summary>
			/// Lazy, so no client exists until the first account query or transfer. The abstract
			/// CreateClient runs only when Value is first read, which is after the derived
			/// constructor has finished.
			/// </summary>
			private protected readonly Lazy<IBinanceTradingClient> _client;

			private readonly UpdatableDataSource<BinanceAccountInformation> _accountInformation;

			protected BalanceSource(VendorContext vendor)
			{
				_client = new Lazy<IBinanceTradingClient>(() => CreateClient(vendor));
				// The fetch uses high priority and discards the error output. A failed fetch
				// therefore shows up only as TryGetData returning false. A five-second TimeSpan is
				// passed to the data source.
				_accountInformation = new UpdatableDataSource<BinanceAccountInformation>((CancellationToken token) => BinanceResponseExtensions.GetResult(_client.Value.GetAccountInformationAsync(BinanceRequestPriority.High, token), out var _), TimeSpan.FromSeconds(5));
			}

			private protected abstract IBinanceTradingClient CreateClient(VendorContext vendor);

			public bool TryGetAssets(out string[] assets, CancellationToken token)
			{
				// Set to empty before any return, so callers never receive null even when the
				// account data is unavailable.
				assets = Array.Empty<string>();
				if (!_accountInformation.TryGetData(out var accountInformation, token))
				{
					return false;
				}
				// Lists every asset in the account's balance list, whatever its amount.
				assets = accountInformation.Balances.Select((BinanceAccountBalance balance) => balance.Asset).ToArray();
				return true;
			}

			public bool TryGetBalance(string asset, out double available, CancellationToken token)
			{
				available = double.NaN;
				if (!_accountInformation.TryGetData(out var accountInformation, token) || !accountInformation.TryGetBalance(asset, out var balance))
				{
					return false;
				}
				// Free is used when present, otherwise MaxWithdrawAmount. For example, Free null
				// and MaxWithdrawAmount 12.5 give 12.5. On failure the output stays NaN.
				available = (double)(balance.Free ?? ((decimal)balance.MaxWithdrawAmount));
				return true;
			}

			/// <summary>
			/// Shared base settings. Each subclass then sets its endpoint and replaces
			/// UtcDateTimeFunc with GetUtcNow, which reads the same platform clock.
			/// </summary>
			private protected BinanceClientConfig CreateConfig(VendorContext vendor)
			{
				return new BinanceClientConfig
				{
					ApiKey = vendor.ConnectionSettings.ApiKey,
					SecretKey = vendor.ConnectionSettings.SecretKey,
					SerializerSettings = VendorConstants.SerializerSettings,
					UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow
				};
			}
		}

		private class SpotBalanceSource : WalletTransferOperation.BalanceSource
		{
			public SpotBalanceSource(VendorContext vendor)
				: base(vendor)
			{
			}

			/// <summary>
			/// Returns the Lazy itself without forcing creation, so Execute and balance reads share
			/// one spot client instance.
			/// </summary>
			public Lazy<IBinanceTradingClient> GetClient()
			{
				return this._client;
			}

			private protected override IBinanceTradingClient CreateClient(VendorContext vendor)
			{
				BinanceClientConfig binanceClientConfig = CreateConfig(vendor);
				// The static endpoint is read only when the client is created. Changing
				// SpotRestEndpoint after the first use does not affect this source.
				binanceClientConfig.BaseRestEndpoint = WalletTransferOperation.SpotRestEndpoint;
				binanceClientConfig.UtcDateTimeFunc = () => WalletTransferOperation.GetUtcNow();
				// The limiter combines the Spot and MarginIP rules under a name taken from a.co.
				return new BinanceSpotTradingClient(binanceClientConfig, BinanceApiLimiter.Create(a.co.냎냋(), new BinanceApiLimitsRule[2]
				{
					BinanceApiLimitsRule.Spot,
					BinanceApiLimitsRule.MarginIP
				}), vendor.Logger);
			}
		}

		private class UsdtFuturesBalanceSource : WalletTransferOperation.BalanceSource
		{
			public UsdtFuturesBalanceSource(VendorContext vendor)
				: base(vendor)
			{
			}

			private protected override IBinanceTradingClient CreateClient(VendorContext vendor)
			{
				BinanceClientConfig binanceClientConfig = CreateConfig(vendor);
				binanceClientConfig.BaseRestEndpoint = WalletTransferOperation.UsdtFuturesRestEndpoint;
				binanceClientConfig.UtcDateTimeFunc = () => WalletTransferOperation.GetUtcNow();
				// Same construction as the spot source, but with the USDT futures endpoint and the
				// UsdtFutures limit rule.
				return new BinanceUsdtMFuturesTradingClient(binanceClientConfig, BinanceApiLimiter.Create(a.co.냎냆(), new BinanceApiLimitsRule[2]
				{
					BinanceApiLimitsRule.UsdtFutures,
					BinanceApiLimitsRule.MarginIP
				}), vendor.Logger);
			}
		}

		private class CoinFuturesBalanceSource : WalletTransferOperation.BalanceSource
		{
			public CoinFuturesBalanceSource(VendorContext vendor)
				: base(vendor)
			{
			}

			private protected override IBinanceTradingClient CreateClient(VendorContext vendor)
			{
				BinanceClientConfig binanceClientConfig = CreateConfig(vendor);
				binanceClientConfig.BaseRestEndpoint = WalletTransferOperation.CoinFuturesRestEndpoint;
				binanceClientConfig.UtcDateTimeFunc = () => WalletTransferOperation.GetUtcNow();
				// Same construction again, with the coin futures endpoint and the CoinFutures
				// limit rule.
				return new BinanceCoinMFuturesTradingClient(binanceClientConfig, BinanceApiLimiter.Create(a.co.냎날(), new BinanceApiLimitsRule[2]
				{
					BinanceApiLimitsRule.CoinFutures,
					BinanceApiLimitsRule.MarginIP
				}), vendor.Logger);
			}
		}

		/// <summary>
		/// The wallets' hosts (hidden strings); a run can point the transfer at another server here.
		/// </summary>
		internal static string SpotRestEndpoint { get; set; } = a.co.낢();

		internal static string UsdtFuturesRestEndpoint { get; set; } = a.co.냎낟();

		internal static string CoinFuturesRestEndpoint { get; set; } = a.co.냎냘();

		private readonly VendorContext _vendor;

		private readonly Action<Message> _messageHandler;

		/// <summary>
		/// Direction code to the pair of sources whose asset lists are intersected for the asset
		/// selector.
		/// </summary>
		private readonly IDictionary<int, (WalletTransferOperation.BalanceSource from, WalletTransferOperation.BalanceSource to)> _transferSources;

		private readonly IDictionary<int, WalletTransferOperation.BalanceSource> _balanceSources;

		private readonly Lazy<IBinanceTradingClient> _spotClient;

		public WalletTransferOperation(VendorContext vendor, Action<Message> messageHandler)
		{
			_vendor = vendor;
			_messageHandler = messageHandler;
			WalletTransferOperation.SpotBalanceSource spot = new WalletTransferOperation.SpotBalanceSource(vendor);
			WalletTransferOperation.UsdtFuturesBalanceSource usdtFutures = new WalletTransferOperation.UsdtFuturesBalanceSource(vendor);
			WalletTransferOperation.CoinFuturesBalanceSource coinFutures = new WalletTransferOperation.CoinFuturesBalanceSource(vendor);
			// Directions 1 and 2 share the spot/USDT-futures pair, and 3 and 4 the
			// spot/coin-futures pair, in the same order. Both directions of a pair therefore offer
			// the same assets, ordered as in the spot list.
			_transferSources = new Dictionary<int, (WalletTransferOperation.BalanceSource from, WalletTransferOperation.BalanceSource to)>
			{
				{
					1,
					(spot, usdtFutures)
				},
				{
					2,
					(spot, usdtFutures)
				},
				{
					3,
					(spot, coinFutures)
				},
				{
					4,
					(spot, coinFutures)
				}
			};
			// Direction code to the single source whose available balance limits the amount: spot
			// for 1 and 3, USDT futures for 2, coin futures for 4.
			_balanceSources = new Dictionary<int, WalletTransferOperation.BalanceSource>
			{
				{
					1,
					spot
				},
				{
					2,
					usdtFutures
				},
				{
					3,
					spot
				},
				{
					4,
					coinFutures
				}
			};
			// Every direction is executed through this spot client, whatever wallets it involves.
			_spotClient = spot.GetClient();
		}

		public bool FillAssets(SettingItemRelationParameters parameters)
		{
			// Returns true once the selector and direction are known, before the background fetch
			// has finished. It returns false when the direction is missing or unmapped, or the
			// item is not a selector.
			if (VendorSettingsExtensions.TryGetSetting(parameters.RelationValuesByParentItem.Keys, out int direction))
			{
				SettingItem dependentItem = parameters.DependentItem;
				SettingItemSelector inst;
				(WalletTransferOperation.BalanceSource from, WalletTransferOperation.BalanceSource to) pair;
				if ((inst = dependentItem as SettingItemSelector) != null && _transferSources.TryGetValue(direction, out pair))
				{
					Task.Run(delegate
					{
						if (pair.from.TryGetAssets(out var fromAssets, _vendor.ConnectionCancellation) && pair.to.TryGetAssets(out var toAssets, _vendor.ConnectionCancellation))
						{
							string[] array = fromAssets.Intersect(toAssets).ToArray();
							inst.Items = array;
							// Keeps the current selection if it is still offered, otherwise picks
							// the first asset. An empty intersection leaves the value null.
							inst.Value = array.FirstOrDefault((string asset) => object.Equals(asset, inst.Value)) ?? array.FirstOrDefault();
						}
					});
					return true;
				}
			}
			return false;
		}

		public bool FillAmount(SettingItemRelationParameters parameters)
		{
			ICollection<SettingItem> keys;
			// Both direction and asset must be set in the parent items before the amount can be
			// filled.
			if (VendorSettingsExtensions.TryGetSetting(keys = parameters.RelationValuesByParentItem.Keys, out int direction) && VendorSettingsExtensions.TryGetSetting(keys, out string asset))
			{
				SettingItem dependentItem = parameters.DependentItem;
				SettingItemDoubleWithLink inst;
				if ((inst = dependentItem as SettingItemDoubleWithLink) != null)
				{
					Task.Run(delegate
					{
						double? num = GetAvailableBalance(direction, asset);
						if (num.HasValue)
						{
							// Resets the entered amount to zero whenever a balance arrives, then
							// sets the maximum to that balance. When no balance is returned the
							// item is left unchanged.
							inst.Value = 0.0;
							inst.Maximum = num.Value;
							inst.Dimension = asset;
							inst.LinkText = SettingItemDoubleExtensions.FormatMaximum(inst);
						}
					});
					return true;
				}
			}
			return false;
		}

		public void Update(IList<SettingItem> settings)
		{
			// Unlike FillAmount, this keeps the entered value and only refreshes the maximum.
			if (!VendorSettingsExtensions.TryGetSetting(settings, out int direction) || !VendorSettingsExtensions.TryGetSetting(settings, out string asset))
			{
				return;
			}
			Task.Run(delegate
			{
				double? num = GetAvailableBalance(direction, asset);
				// The amount item is found by a name from a.co. If it is not a
				// SettingItemDoubleWithLink, nothing changes.
				if (num.HasValue && settings.GetItemByName(a.co.낒낾()) is SettingItemDoubleWithLink settingItemDoubleWithLink)
				{
					double value = num.Value;
					// Skips the assignment and link-text rebuild when the balance has not changed.
					if (settingItemDoubleWithLink.Maximum != value)
					{
						settingItemDoubleWithLink.Maximum = value;
						settingItemDoubleWithLink.LinkText = SettingItemDoubleExtensions.FormatMaximum(settingItemDoubleWithLink);
					}
				}
			});
		}

		public string BuildConfirmation(IList<SettingItem> settings)
		{
			// Returns null if any of direction, asset or amount is missing.
			if (!VendorSettingsExtensions.TryGetSetting(settings, out int direction) || !VendorSettingsExtensions.TryGetSetting(settings, out string asset) || !VendorSettingsExtensions.TryGetSetting(settings, out double amount))
			{
				return null;
			}
			// Joins a localized label, the amount formatted with the asset and argument -8, and
			// the localized direction name, using separators from a.co.
			return $"{loc._(a.co.낒냽(), null, a.co.낒낝())}{a.co.냽()}{BinanceVendor.DoubleExtensions.ToString(amount, asset, -8)}{a.co.냽()}{loc._(GetDirectionName(direction), null, a.co.낒낝())}{a.co.낒냯()}";
		}

		public void Execute(IList<SettingItem> settings)
		{
			if (!VendorSettingsExtensions.TryGetSetting(settings, out int direction) || !VendorSettingsExtensions.TryGetSetting(settings, out string asset) || !VendorSettingsExtensions.TryGetSetting(settings, out double amount))
			{
				return;
			}
			// If the spot client does not implement IBinanceTransferClient, nothing is sent and no
			// message is raised.
			IBinanceTransferClient binanceTransferClient = _spotClient.Value as IBinanceTransferClient;
			if (binanceTransferClient != null)
			{
				// Blocks the calling thread until the transfer request completes. The double
				// amount is converted to decimal for the query.
				BinanceTransferResult binanceTransferResult = BinanceResponseExtensions.GetResult(binanceTransferClient.TransferAsync(new BinanceTransferQueryParams
				{
					Direction = direction,
					Asset = asset,
					Amount = (decimal)amount
				}, BinanceRequestPriority.High, _vendor.ConnectionCancellation), out BinanceError error);
				// An error produces a refuse ticket with the error text, and a non-null result
				// produces an info ticket with the amount. If both are null, no message is sent.
				if (error != null)
				{
					SendMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
				}
				else if (binanceTransferResult != null)
				{
					SendMessage(MessageDealTicket.CreateInfoDealTicket(a.co.낒낹(), a.co.낒내() + BinanceVendor.DoubleExtensions.ToString(amount, asset, -8)));
				}
			}
		}

		private double? GetAvailableBalance(int direction, string asset)
		{
			// Null when the direction has no source or the balance cannot be read. That lets
			// callers leave their setting items untouched.
			if (!_balanceSources.TryGetValue(direction, out WalletTransferOperation.BalanceSource value) || !value.TryGetBalance(asset, out var available, _vendor.ConnectionCancellation))
			{
				return default(double?);
			}
			return available;
		}

		private void SendMessage(Message message)
		{
			// The handler is optional, so a null handler silently drops messages.
			_messageHandler?.Invoke(message);
		}

		private static DateTime GetUtcNow()
		{
			return Core.Instance.TimeUtils.DateTimeUtcNow;
		}

		/// <summary>
		/// Maps the four direction codes to name keys and returns an empty string for any other
		/// value. BuildConfirmation passes the result to loc._.
		/// </summary>
		internal static string GetDirectionName(int direction)
		{
			string result;
			switch (direction)
			{
			case 1:
				result = a.co.낒낯();
				break;
			case 2:
				result = a.co.낒낪();
				break;
			case 3:
				result = a.co.낒낱();
				break;
			case 4:
				result = a.co.낒냓();
				break;
			default:
				result = string.Empty;
				break;
			}
			return result;
		}
	}
}
