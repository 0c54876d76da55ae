// The base of the option topics (absent), written from its caller GreekDataTopic.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>An option's value from the core's pricing model, sent again when the option's or its underlier's price moves.</summary>
internal abstract class OptionDataTopic : SymbolDataTopic<double>
{
    protected readonly PriceModel optionCalculator = PriceModel.CreateModel();

    private Symbol underlier;

    protected OptionDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
        : base(topicId, messageSender, symbolName, connectionName)
    {
    }

    protected override void Subscribe()
    {
        this.symbol.NewQuote += this.OnNewQuote;
        this.symbol.NewLast += this.OnNewLast;
        this.underlier = this.symbol.Underlier;
        if (this.underlier != null)
        {
            this.underlier.NewQuote += this.OnNewQuote;
            this.underlier.NewLast += this.OnNewLast;
        }
    }

    protected override void Unsubscribe()
    {
        this.symbol.NewQuote -= this.OnNewQuote;
        this.symbol.NewLast -= this.OnNewLast;
        if (this.underlier != null)
        {
            this.underlier.NewQuote -= this.OnNewQuote;
            this.underlier.NewLast -= this.OnNewLast;
        }
    }

    private void OnNewQuote(Symbol sender, Quote quote) => this.SendUpdate();

    private void OnNewLast(Symbol sender, Last last) => this.SendUpdate();
}
