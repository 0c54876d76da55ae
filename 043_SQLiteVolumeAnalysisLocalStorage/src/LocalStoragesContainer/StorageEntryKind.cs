/*
 * Internal enum whose default zero value is None, followed by members numbered 1 through 7.
 */
namespace LocalStoragesContainer
{
	internal enum StorageEntryKind
	{
		None,
		Kind1,
		Kind2,
		Kind3,
		Kind4,
		Kind5,
		Kind6,
		Kind7
	}
}
