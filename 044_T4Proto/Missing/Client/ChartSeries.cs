// Written for 044 from src/_/ChartResponse.cs, the part's chart reply: the series it holds besides its bars (the bars
// are the vendor's Candle, joined by alias in Missing/GlobalUsings.cs). Nothing reads these series' fields, so they
// have none here.
namespace 낷;

/// <summary>A market-mode change of the chart reply.</summary>
internal class 낷넄
{
}

/// <summary>An open-interest value of the chart reply.</summary>
internal class 낷냮
{
}

/// <summary>A settlement of the chart reply.</summary>
internal class 낷냴
{
}
