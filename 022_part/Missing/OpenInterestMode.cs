namespace 낙;

/// <summary>Open interest mode; the values are the ones the settings store (0, 1, 2).</summary>
internal enum OpenInterestMode
{
    Disabled = 0,
    낒냰낵 = 2,
}
