using Newtonsoft.Json;
namespace KuCoinVendor.Api.Models
{
	/// <summary>
	/// Represents the information when a connection is requested.
	/// </summary>
	internal class ConnectionInfo
	{
		/// <summary>
		/// Gets or sets the token.
		/// </summary>
		/// <value>The token.</value>
		[JsonProperty("token")]
		public string Token
		{
			get
			{
				return this.token;
			}
			set
			{
				this.token = value;
			}
		}

		/// <summary>
		/// Token and server list come from the same response and are used together to open the live
		/// connection.
		/// </summary>
		private string token;

		/// <summary>
		/// Gets or sets the instance servers.
		/// </summary>
		/// <value>The instance servers.</value>
		[JsonProperty("instanceServers")]
		public InstanceServer[] InstanceServers
		{
			get
			{
				return this.instanceServers;
			}
			set
			{
				this.instanceServers = value;
			}
		}

		/// <summary>
		/// Null when the response has no instanceServers; callers must check before picking a
		/// server.
		/// </summary>
		private InstanceServer[] instanceServers;
	}
}
