// The trading side of the part (the trading vendor 낭.낭냻, its client 낭.낭냔, the order strategies and trackers) is
// not in this build (see the csproj). The part's interface file still names its models in handler and interface
// declarations, and ConversionExtensions reads a strategy order's type and trailing flag; these names stand in their
// place with only the members the compiled files read.

namespace 낭
{
    /// <summary>A fills update of the account stream (trading side, not in this build).</summary>
    internal class 낭냍 { }

    /// <summary>An order request/event record (trading side, not in this build).</summary>
    internal class 낭냪 { }

    /// <summary>A position-set update (trading side, not in this build).</summary>
    internal class 낭넆 { }

    /// <summary>A strategy-events update (trading side, not in this build).</summary>
    internal class 낭낝 { }

    /// <summary>An account balance (trading side, not in this build).</summary>
    internal class 낭낺 { }

    /// <summary>A strategy parameter update (trading side, not in this build).</summary>
    internal class 낭낾 { }

    /// <summary>A strategy order (the part's StrategyOrder, not in this build): its order type and trailing flag.</summary>
    internal class 낭납
    {
        public BellaVio.API.ValratecOrderType? OrderType { get; set; }

        public bool IsTrailing { get; set; }
    }
}

namespace BellaVio.API.Contracts
{
    /// <summary>A strategy's kind (the trading side's 낭넄, not in this build); named by the strategy-event models.</summary>
    internal enum StrategyKind { }

    /// <summary>A submit notice of a strategy event (trading side, not in this build).</summary>
    internal class SubmitInfo { }
}
