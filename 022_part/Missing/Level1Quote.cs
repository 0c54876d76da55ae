namespace 낙;

/// <summary>The last level1 quote of a symbol (best bid and ask).</summary>
internal class Level1Quote
{
    public decimal Bid { get; set; }

    public decimal Ask { get; set; }
}
