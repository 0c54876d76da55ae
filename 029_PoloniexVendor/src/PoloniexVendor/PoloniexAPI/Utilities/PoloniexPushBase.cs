using Newtonsoft.Json;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
	/// <summary>
	/// Base for the push API subscribe and unsubscribe requests; Newtonsoft.Json serializes Name as
	/// "command" and Argument as "channel".
	/// </summary>
	internal class PoloniexPushBase
	{
		/// <summary>
		/// Raw command to indicate client request for subscribing real time data flow
		/// </summary>
		protected const string SUBSCRIBE = "subscribe";

		/// <summary>
		/// Raw command to indicate client request for unsubscribing real time data flow
		/// </summary>
		protected const string UNSUBSCRIBE = "unsubscribe";

		private string _name;
		/// <summary>
		/// Request type. Available values: "subscribe" and "unsubscribe"
		/// </summary>
		[JsonProperty(PropertyName = "command")]
		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		private string _argument;
		/// <summary>
		/// Channel of push interest
		/// </summary>
		[JsonProperty(PropertyName = "channel")]
		public string Argument
		{
			get { return _argument; }
			set { _argument = value; }
		}

		/// <summary>
		/// Derived requests pass SUBSCRIBE or UNSUBSCRIBE here; Argument stays null until the
		/// caller sets the channel.
		/// </summary>
		protected PoloniexPushBase(string name)
		{
			Name = name;
		}
	}
}
