namespace 낙;

/// <summary>Open interest mode; the values are the ones the settings store (0, 1, 2).</summary>
internal enum 낙냾
{
    Disabled = 0,
    낒냰낵 = 2,
}
