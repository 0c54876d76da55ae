using DeltaVendor.Common;

namespace DeltaVendor.API.Responses;

// The stream messages the adapters read: each is the model its channel carries.

internal class DeltaTradeResponse : Trade { }

internal class DeltaTickerResponse : Ticker { }

internal class DeltaGetMarkPriceResponse : PriceUpdate { }

internal class DeltaBidAskResponse : QuoteUpdate { }

internal class DeltaOrderbookSnapshotResponse : DeltaOrderBookMessage { }

internal class DeltaOrderbookUpdateResponse : DeltaOrderBookMessage { }

internal class DeltaPositionResponse : DeltaPosition { }

internal class DeltaOrderResponse : DeltaOrder { }

internal class DeltaAssetMarginsResponse : WalletBalance { }

internal class DeltaGetWalletBalanceResponse : WalletBalance { }
