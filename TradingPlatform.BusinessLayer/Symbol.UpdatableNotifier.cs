namespace TradingPlatform.BusinessLayer;

/// <summary>The symbol tells when it was updated (its Updated event).</summary>
public partial class Symbol : IUpdatableNotifierEntity<Symbol>
{
}
