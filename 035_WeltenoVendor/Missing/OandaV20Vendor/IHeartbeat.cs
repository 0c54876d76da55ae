namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// A line of a stream (price or transaction) that may be a heartbeat; StreamSession raises only the others.
/// </summary>
internal interface IHeartbeat
{
	bool IsHeartbeat();
}
