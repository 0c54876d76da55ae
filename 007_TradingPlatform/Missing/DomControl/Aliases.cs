// DOM control: names the trading-objects column uses for classes the repository holds under other names.
// The order/position comparers of the cancel/modify priority are Plugins/Scalper/Comparers.cs's: FIFO = ascending by time
// (OpenTime comparer), LIFO = descending (LastUpdateTime comparer), max volume = by quantity (Volume comparer).
global using OrderFifoComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalOrderComparer_OpenTime;
global using OrderLifoComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalOrderComparer_LastUpdateTime;
global using OrderMaxVolumeComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalOrderComparer_Volume;
global using PositionFifoComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalPositionComparer_OpenTime;
global using PositionLifoComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalPositionComparer_LastUpdateTime;
global using PositionMaxVolumeComparer = TradingPlatform.PresentationLayer.Plugins.Scalper.ScalperInternalPositionComparer_Volume;
// `LocalOrders.LocalOrderEventArgs`: the core's local orders namespace.
global using LocalOrders = TradingPlatform.BusinessLayer.LocalOrders;
// The level-1 bar's date/time item (Level1BarManager) is src/_'s ToolbarRendererLevel1DateTimeItem.
global using ToolbarRendererLevel1DateItem = 냤.ToolbarRendererLevel1DateTimeItem;
// The labels the order columns write on an order and its SL/TP (set in the DOM settings) are CustomScalper's SmartViewStrings.
global using OrderTypeLabels = CustomScalper.Settings.SmartViewStrings;
// The book columns' side, order-type provider and owner are the src/_ columns' hidden Quantity, IShowSpread.
global using Quantity = 너.Quantity;
global using IShowSpread = 너.IShowSpread;
// The DOM's size, orders count and cumulative count columns are src/_'s SizeColumn, CountRenderer and CumulativeCountRenderer.
global using SizeRenderer = 냤.SizeColumn;
global using CountRenderer = 냤.CountRenderer;
global using CumulativeCountRenderer = 냤.CumulativeCountRenderer;
global using IScalperCacheClientRenderer = 너.IScalperCacheClientRenderer;
// The DOM's book changes and their numbers columns are src/_'s ScalperLiquidityChangesRenderer and ScalperLiquidityChangesNumbersRenderer (ScalperLiquidityChangesRenderer.cs, ScalperLiquidityChangesNumbersRenderer.cs).
global using ScalperLiquidityChangesRenderer = 냤.ScalperLiquidityChangesRenderer;
global using ScalperLiquidityChangesNumbersRenderer = 냤.ScalperLiquidityChangesNumbersRenderer;
// The DOM's P/L column is Plugins/Scalper's PnlColumn; its cell style is src/_'s row style CellStyle of kind CellStyleType.
global using ProfitLossRenderer = TradingPlatform.PresentationLayer.Plugins.Scalper.PnlColumn;
global using CellStyle = 너.CellStyle;
global using CellStyleType = 너.CellStyleType;
// The DOM's recent last-trade size column is Plugins/Scalper/Columns' RecentLastTradeSizeColumn, a cache client.
global using RecentLastTradeSizeRenderer = TradingPlatform.PresentationLayer.Plugins.Scalper.Columns.RecentLastTradeSizeColumn;
global using IClientColumn = 너.IScalperCacheClientRenderer;
// The control counts its book-changes columns as the liquidity cache's clients by this base: src/_'s ScalperLiquidityChangesRendererBase.
global using ScalperLiquidityChangesRendererBase = 냤.ScalperLiquidityChangesRendererBase;
// The DOM's comment column is src/_'s price notes column OrderCommentRenderer (OrderCommentRenderer.cs on CommentRendererBase.cs's CommentRendererBase).
global using OrderCommentRenderer = 냤.OrderCommentRenderer;
// The DOM's volume-analysis columns are src/_'s volume profile of a range VolumeAnalysisRenderer (VolumeAnalysisRenderer.cs).
global using VolumeAnalysisRenderer = 냤.VolumeAnalysisRenderer;
// The volume-analysis columns' reload kinds (VolumeAnalysisRenderer's ReloadType) are SimpleVolsProfileColumn's ReloadType; the DOM's volume-profile
// table is src/_'s SimpleVolsProfileColumn.
global using ReloadType = 너.ReloadType;
global using ScalperVolumeAnalysisRenderer = 냤.SimpleVolsProfileColumn;
// The DOM's new-order hint (order type and quantity beside the cursor over a trading column) is src/_'s OrderHintRenderer
// on the control as its cursor, price and order-type provider.
global using ScalperTradingRenderer = 냣.OrderHintRenderer;
// The DOM's recent bid and ask trade-size columns are src/ScalperPriceLadder's BidCumulativeColumnBase/AskCumulativeColumnBase
// on CumulativeColumnBase and LevelColumnBase, the recent-levels cache's clients (their absent base in
// RecentCumulativeColumns.cs).
global using RecentCumulativeSizeRenderer = ScalperPriceLadder.Columns.LevelColumnBase;
global using RecentTradeSizeRenderer = ScalperPriceLadder.Columns.CumulativeColumnBase;
global using RecentBidTradeSizeRenderer = ScalperPriceLadder.Columns.BidCumulativeColumnBase;
global using RecentAskTradeSizeRenderer = ScalperPriceLadder.Columns.AskCumulativeColumnBase;
