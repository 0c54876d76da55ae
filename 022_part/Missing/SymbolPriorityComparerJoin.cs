namespace 낙;

/// <summary>SymbolPriorityComparer.SetPriority under its hidden name (the comparer is SymbolPriorityComparer, Aliases.cs).</summary>
internal static class SymbolPriorityComparerJoin
{
    public static void 낿(this SymbolPriorityComparer comparer, int priority, IEnumerable<string> symbols) => comparer.SetPriority(priority, symbols);
}
