namespace 낙;

/// <summary>PnL formula; the settings store 0 or 1 and the code casts them.</summary>
internal enum 낙넃
{
}
