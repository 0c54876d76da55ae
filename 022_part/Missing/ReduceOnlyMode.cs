namespace 낙;

/// <summary>
/// Whether a futures order opens or only reduces (closes) a position: the reduce-only radio's values (1 open, 2 close;
/// OrderSettingsExtensions.AddReduceOnly) and an order's reduce-only flag (2 reduce-only, 1 otherwise). Written from
/// its callers: the radio's default (낒냰낡) selects the open item and shows no text, as does an order that is not
/// reduce-only (낒낰냵), so both names are the open value.
/// </summary>
internal enum ReduceOnlyMode
{
    낒낰냵 = 1,
    낒냰낡 = 낒낰냵,
    낒냰낲 = 2,
}
