// Names the Market Replay and Trading Simulator panels use for types held under other names.
global using HistoryPlayerSpeed = EmulatorBasedHelper.HistoryPlayerSpeed;
global using CoreLoc = TradingPlatform.BusinessLayer.loc;
