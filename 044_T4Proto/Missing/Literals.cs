namespace LorneRix.Common;

/// <summary>
/// The part's accessor of its literal texts (absent; called by MarketDefinition.BuildId). Its table is not in the
/// repository, so the accessor returns a marker made from its own name; it still joins and splits symbol ids
/// consistently, since LorneRix.CharsGetMessageSymbolInfo splits on the same text.
/// </summary>
internal static class Literals
{
    internal static string IdSeparator() => "{IdSeparator}";
}
