using System;

namespace SearchPanelPlugin
{
	/// <summary>
	/// String parser, used for highlighting text, found by search panel
	/// </summary>
	class HighLightParser
	{
		/// <summary>
		/// Text which should be displayed before highlighted part
		/// </summary>
		public string Preffix { get; private set; }
		/// <summary>
		/// Text which should be displayed after highlighted part
		/// </summary>
		public string Suffix { get; private set; }
		/// <summary>
		/// Highlighted text
		/// </summary>
		public string HighLight { get; private set; }

		public HighLightParser(string fullName, string highLightPart)
		{
			// Matching ignores case, but HighLight keeps the casing from fullName. Example:
			// "EURUSD" with "usd" gives "EUR", "USD", "".
			int highlightPos = fullName.IndexOf(highLightPart, StringComparison.InvariantCultureIgnoreCase);

			// With no match, only Preffix is set; HighLight and Suffix stay null.
			if (highlightPos < 0)
			{
				Preffix = fullName;
				return;
			}
			Preffix = fullName.Substring(0, highlightPos);
			HighLight = fullName.Substring(highlightPos, highLightPart.Length);
			int suffixPos = highlightPos + highLightPart.Length;
			Suffix = fullName.Substring(suffixPos, fullName.Length - suffixPos);
		}
	}
}
