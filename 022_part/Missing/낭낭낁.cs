namespace 낙;

/// <summary>
/// Stands in for a hidden string table of the part (constants the futures market data vendor names: stream topics,
/// periods, assets, messages), absent from the sources. Nothing is decoded: each constant is a marker of its own name.
/// </summary>
internal static class 낭낭낁
{
    public const string 낭낄낌 = "{낭낄낌}";

    public const string 낭낄낙 = "{낭낄낙}";

    public const string 낭낅낒 = "{낭낅낒}";

    public const string 낭낅낓 = "{낭낅낓}";

    public const string 낭낅낝 = "{낭낅낝}";

    public const string 낭낆낄 = "{낭낆낄}";

    public const string 낭낆낅 = "{낭낆낅}";

    public const string 낭낆낇 = "{낭낆낇}";

    public const string 낭낆낋 = "{낭낆낋}";

    public const string 낭낆낌 = "{낭낆낌}";

    public const string 낭낆낑 = "{낭낆낑}";

    public const string 낭낆낒 = "{낭낆낒}";

    public const string 낭낈낓 = "{낭낈낓}";

    public const string 낭낌낍 = "{낭낌낍}";

    public const string 낭낌낛 = "{낭낌낛}";

    public const string 낭낌낝 = "{낭낌낝}";
}
