// Chart centre: the POC line's New York time, absent from its file, written from its view's quarterly
// contract menu: a date's clock time read as New York time (the exchange's), given back in UTC.
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class POCLineDataCacheTool
    {
        private static readonly Lazy<TimeZoneInfo> NewYork = new(() => TimeZoneInfo.FindSystemTimeZoneById("America/New_York"));

        internal static DateTime SetNewYorkTime(DateTime dateTime) =>
            TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dateTime, DateTimeKind.Unspecified), NewYork.Value);
    }
}
