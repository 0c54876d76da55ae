// Chart centre: the TPA strategy's names as the chart's tool reads them (the strategy itself is absent from
// the repository): its name and input names are held hidden, so each returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class TPAStrategy
    {
        internal sealed class HiddenName
        {
            private readonly string marker;

            public HiddenName(string name) => this.marker = "{TPAStrategy." + name + "}";

            public string Get() => this.marker;
        }

        public static readonly HiddenName Name = new(nameof(Name));

        internal static class Inputs
        {
            public static readonly HiddenName StrategyPosition = new("Inputs." + nameof(StrategyPosition));
            public static readonly HiddenName Symbol = new("Inputs." + nameof(Symbol));
        }
    }
}
