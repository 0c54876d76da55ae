using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    private string sessionsContainerId;
    private SymbolSessionsInfo sessionsInfo;

    /// <summary>How long the vendor's quotes are delayed.</summary>
    public TimeSpan QuoteDelay { get; internal set; }

    public DateTime MaturityDate { get; internal set; }

    public DateTime LastTradingDate { get; internal set; }

    /// <summary>An option's exercise style (not given by the vendors' messages: Unspecified).</summary>
    public OptionCodingStyle OptionStyle { get; internal set; }

    /// <summary>Id of the option series the symbol belongs to.</summary>
    public OptionSerie OptionSerie { get; internal set; }

    /// <summary>The sessions of the container the symbol trades in, taken once from its connection's vendor; null without one.</summary>
    public SymbolSessionsInfo CurrentSessionsInfo
    {
        get
        {
            if (this.sessionsInfo == null && this.sessionsContainerId != null && this.Connection?.Vendor != null)
            {
                var container = this.Connection.Vendor.GetSessions(CancellationToken.None)?.FirstOrDefault(c => c.Id == this.sessionsContainerId);
                if (container != null)
                    this.sessionsInfo = new SymbolSessionsInfo(container);
            }
            return this.sessionsInfo;
        }
    }

    private void UpdateDetails(MessageSymbol message)
    {
        this.QuoteDelay = message.QuoteDelay;
        this.MaturityDate = message.MaturityDate;
        this.LastTradingDate = message.LastTradingDate;
        this.OptionSerie = message.OptionSerieId;
        if (this.sessionsContainerId != message.SessionsContainerId)
            this.sessionsInfo = null;
        this.sessionsContainerId = message.SessionsContainerId;
    }
}
