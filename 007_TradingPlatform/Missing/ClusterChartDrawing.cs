// Chart centre: small pieces of the cluster chart's drawing, absent from the repository; written from the
// renderer's calls.
global using VolumeProfileRawParameters = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileCentralAreaInfo;
global using ImbalanceZoneType = ImbalanceZones.ImbalanceZoneType;
global using ImbalanceLabelData = TradingPlatform.PresentationLayer.Plugins.Shared.PriceZone;
// A bar's stick as the cluster chart draws it after its footprints (falling, rising or doji, its x, the candle zone's x,
// the screen y of open/close and high/low) is src/BookHeatMapSuport's built CandleBarLayout (the same members).
global using VABarDrawingData = BookHeatMapSuport.CandleBarLayout;
