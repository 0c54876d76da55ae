/*
 * Holds one settable Reason string that describes an error.
 */
namespace DxFeedVendor.Models
{
	internal class ApiError
	{
		private string reason;

		public string Reason
		{
			get
			{
				return reason;
			}
			set
			{
				reason = value;
			}
		}
	}
}
