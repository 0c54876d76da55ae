namespace TradingPlatform.BusinessLayer
{
    public partial class OptionSerie
    {
        /// <summary>The series' kind, as its vendor message gives it.</summary>
        public OptionSerieType SerieType { get; }
    }

    public sealed partial class Core
    {
        /// <summary>The option expirations the request names (underlier, exchange), from the connection it names.</summary>
        public IList<OptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters parameters)
        {
            var connection = parameters == null ? null : this.Connections.Connected.FirstOrDefault(c => c.Id == parameters.ConnectionId);
            return connection?.GetOptionSeries(parameters) ?? new List<OptionSerie>();
        }

        /// <summary>The options (strikes) the request names, from the connection it names.</summary>
        public IList<Symbol> GetStrikes(GetStrikesRequestParameters parameters)
        {
            var connection = parameters == null ? null : this.Connections.Connected.FirstOrDefault(c => c.Id == parameters.ConnectionId);
            return connection?.GetStrikes(parameters) ?? new List<Symbol>();
        }
    }
}

namespace TradingPlatform.BusinessLayer.Integration
{
    public partial class MessageOptionSerie
    {
        public OptionSerieType SerieType { get; set; }
    }
}
