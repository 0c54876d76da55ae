namespace ProjectXVendor.API.RTD.Responses;

/// <summary>
/// Reasons for a real-time notification from ProjectX Gateway (<see href="https://gateway.docs.projectx.com/docs/realtime/#message-actions">Product documentation</see>).
/// </summary>
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ProjectXUserRTDResponseAction
{
	/// <summary>
	/// An object has been created.
	/// </summary>
	Created = 0,

	/// <summary>
	/// An object has been updated.
	/// </summary>
	Updated = 1,

	/// <summary>
	/// An object has been deleted.
	/// </summary>
	Deleted = 2,
}
