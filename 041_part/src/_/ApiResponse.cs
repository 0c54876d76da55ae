/*
 * Carries a payload of type T together with an error string and a 낣.HuobiRateLimits value, each
 * exposed through plain get/set properties.
 */
namespace 낰
{
	internal class ApiResponse<T>
	{
		private T items;

		private string error;

		private 낣.HuobiRateLimits limits;

		public T Items
		{
			get
			{
				return items;
			}
			set
			{
				items = value;
			}
		}

		public string Error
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

		public 낣.HuobiRateLimits Limits
		{
			get
			{
				return limits;
			}
			set
			{
				limits = value;
			}
		}
	}
}
