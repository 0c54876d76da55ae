namespace TimeZoneConverter;

/// <summary>
/// Defines how ICU link names should be resolved.
/// </summary>
public enum LinkResolution
{
	/// <summary>
	/// The default resolution method.
	/// </summary>
	Default = 0,

	/// <summary>
	/// Link names are resolved to their canonical form.
	/// </summary>
	Canonical = 1,

	/// <summary>
	/// Link names are resolved to their original form.
	/// </summary>
	Original = 2
}
