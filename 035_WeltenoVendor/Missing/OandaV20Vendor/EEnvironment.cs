namespace OandaV20Vendor.OandaAPIWrapper;

/// <summary>
/// The broker's two environments; Credentials maps each to its REST and stream addresses.
/// </summary>
internal enum EEnvironment
{
	Practice,
	Trade
}
