/*
 * Plain mutable record describing one exchange by a single-character code, a MIC string and a
 * description; nothing here checks or links the three.
 */
namespace DxFeedVendor.Entities
{
	internal class ExchangeInfo
	{
		private char code;

		private string mic;

		private string description;

		public char Code
		{
			get
			{
				return code;
			}
			set
			{
				code = value;
			}
		}

		public string MIC
		{
			get
			{
				return mic;
			}
			set
			{
				mic = value;
			}
		}

		public string Description
		{
			get
			{
				return description;
			}
			set
			{
				description = value;
			}
		}
	}
}
