namespace 낙;

/// <summary>How level1 quotes are updated; the values are the ones the connection settings store (0, 1, 2).</summary>
internal enum Level1UpdateFrequency
{
    낒냰넏 = 0,
    낒낓 = 1,
    낒냰냪 = 2,

    // The names the spot vendor reads the same values by: realtime quotes from their own stream, periodic ones
    // from the ticker updates.
    _1S = 낒낓,
    _Refresh = 낒냰넏,
}
