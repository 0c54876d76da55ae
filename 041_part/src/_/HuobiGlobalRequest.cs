/*
 * Base request that gives each instance a process-wide unique id from an Interlocked counter, so
 * the first instance gets 1, and serializes that id as the string field id.
 */
using System.Threading;
using Newtonsoft.Json;

namespace 낣
{
	internal class HuobiGlobalRequest
	{
		[JsonIgnore]
		private static long lastId;

		private long id;

		[JsonIgnore]
		public long Id
		{
			get
			{
				return id;
			}
			private set
			{
				id = value;
			}
		}

		[JsonProperty("id")]
		public string _stringId
		{
			get
			{
				return Id.ToString();
			}
		}

		public HuobiGlobalRequest()
		{
			Id = Interlocked.Increment(ref lastId);
		}
	}
}
