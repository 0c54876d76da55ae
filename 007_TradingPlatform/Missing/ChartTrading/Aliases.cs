// Chart trading overlay: the trading-tools renderer names the overlay's views and the order
// style by their readable names; the repository holds them as the order tool 넎.OrderTradingToolView (src/_/OrderTradingToolView.cs), the
// SL/TP tool OrderTools.SlTpTradingTool (src/OrderTools) and the order tool style 냣.OrderTradingToolStyle (src/_).
global using OrderTradingToolView = 넎.OrderTradingToolView;
global using BracketTradingToolView = OrderTools.SlTpTradingTool;
global using OrderTradeStyle = 냣.OrderTradingToolStyle;
// the SL/TP tool's name for the answer of a rules check
global using AllowedResult = TradingPlatform.BusinessLayer.RuleCheckResult;
// the position style: the renderer's TradeStyle and the position controller's PnlPlateStyle are the repository's
// P&L plate style (src/ChartTradingToolsStyles: P/L type, colouring by side or by profit, profit/loss plates and lines)
global using TradeStyle = ChartTradingToolsStyles.PnlPlateStyle;
global using PnlPlateStyle = ChartTradingToolsStyles.PnlPlateStyle;
