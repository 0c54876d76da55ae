/*
 * Generic container pairing an ApiError with a content value of type T; nothing here keeps them
 * from both being set or both being null.
 */
namespace DxFeedVendor.Models
{
	internal class ApiResponse<T>
	{
		private ApiError error;

		private T content;

		public ApiError Error
		{
			get
			{
				return error;
			}
			set
			{
				error = value;
			}
		}

		public T Content
		{
			get
			{
				return content;
			}
			set
			{
				content = value;
			}
		}
	}
}
