namespace 낙;

/// <summary>
/// Stands in for a hidden string table of the part (constants the futures market data vendor names: stream topics,
/// periods, assets, messages), absent from the sources. Nothing is decoded: each constant is a marker of its own name.
/// </summary>
internal static class 낭낭낄
{
    public const string 낭낁낆 = "{낭낁낆}";

    public const string 낭낁낉 = "{낭낁낉}";

    public const string 낭낁낊 = "{낭낁낊}";

    public const string 낭낁낌 = "{낭낁낌}";

    public const string 낭낁낏 = "{낭낁낏}";

    public const string 낭낁넄 = "{낭낁넄}";

    public const string 낭낅낟 = "{낭낅낟}";
}
