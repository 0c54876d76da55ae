/*
 * History query serialized as req, from and to, together with the string id inherited from
 * HuobiGlobalRequest, which each new instance takes from a shared counter.
 */
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalHistoryRequest : HuobiGlobalRequest
	{
		private string request;

		private long from;

		private long to;

		[JsonProperty("req")]
		public string Request
		{
			get
			{
				return request;
			}
			set
			{
				request = value;
			}
		}

		[JsonProperty("from")]
		public long From
		{
			get
			{
				return from;
			}
			set
			{
				from = value;
			}
		}

		[JsonProperty("to")]
		public long To
		{
			get
			{
				return to;
			}
			set
			{
				to = value;
			}
		}
	}
}
