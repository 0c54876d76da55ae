/*
 * Factory methods build 낤.낤납 values from an id and a data string. The plain and flagged variants
 * differ only in their two leading a.n strings and the boolean they pass.
 */
namespace 냂
{
	internal class WaitObject
	{
		#region Static and constant

		internal static 낤.낤납 Create(string id, string data) => Create(default, default, id, data, default);

		internal static 낤.낤납 Create
		(
			string? first,
			string? second,
			string id,
			string data,
			string? third
		)
		{
			// The optional strings follow the flag in first, second, third order, unlike the
			// parameter order.
			return
			new
			(
				a.n.냋(),
				a.n.낟(),
				id,
				data,
				false,
				first,
				second,
				third
			);
		}

		internal static 낤.낤납 CreateFlagged(string id, string data) => CreateFlagged(default, default, id, data, default);

		internal static 낤.낤납 CreateFlagged
		(
			string? first,
			string? second,
			string id,
			string data,
			string? third
		)
		{
			return
			new
			(
				a.n.냆(),
				a.n.냘(),
				id,
				data,
				true,
				first,
				second,
				third
			);
		}

		#endregion
	}
}
