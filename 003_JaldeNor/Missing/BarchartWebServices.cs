using System;
using System.Collections.Generic;
using JaldeNor;

namespace BarchartServices
{
    /// <summary>
    /// The web-services client under the name and members the vendor calls; the part holds it as
    /// JaldeNor.Barchart_WebServices_API (login with user settings, instruments, option chains, history). Each member is
    /// that class's own: instruments of an exchange (cached), an instrument by symbol, option series, ticks, daily bars
    /// (without a minute timeframe) and minute bars.
    /// </summary>
    internal sealed class BarchartWebServices
    {
        private readonly Barchart_WebServices_API api;

        public BarchartWebServices(string user, string password) => api = new Barchart_WebServices_API(user, password);

        public BarChartWebServicesUserSettings UserSettings => api.UserSettings;

        public static List<BarchartWebServicesInstrument> LoadInstruments(string exchange, string tempFolder)
            => Barchart_WebServices_API.GetAvailableInstruments(exchange, tempFolder);

        public static BarchartWebServicesInstrument GetInstrument(string symbol) => Barchart_WebServices_API.GetInstrument(symbol);

        public List<BarChartWebServiesOptionSerie> GetOptionSeries(string symbol) => api.GetOptionChains(symbol);

        public List<BarChartWebServicesTick> GetTicks(string symbol, DateTime start, DateTime end) => api.GetHistoryTicks(symbol, start, end);

        public List<BarChartWebServicesBar> GetBars(string symbol, DateTime start, DateTime end) => api.GetHistoryLadder(symbol, start, end);

        public List<BarChartWebServicesBar> GetBars(string symbol, DateTime start, DateTime end, int minutes) => api.GetHistoryBars(symbol, start, end, minutes);
    }
}
