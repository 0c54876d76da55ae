using StringTable = KuCoinVendor.Strings.StringTable;
using Newtonsoft.Json;
namespace KuCoinVendor.Api.Models
{
	/// <summary>
	/// Container for the model IntanceServer.
	/// </summary>
	internal class InstanceServer
	{
		/// <summary>
		/// Gets or sets the endpoint.
		/// </summary>
		/// <value>The endpoint.</value>
		[JsonProperty("endpoint")]
		public string Endpoint
		{
			get
			{
				return this.endpoint;
			}
			set
			{
				this.endpoint = value;
			}
		}

		private string endpoint;

		/// <summary>
		/// Gets or sets the protocol.
		/// </summary>
		/// <value>The protocol.</value>
		[JsonProperty("protocol")]
		public string Protocol
		{
			get
			{
				return this.protocol;
			}
			set
			{
				this.protocol = value;
			}
		}

		private string protocol;

		/// <summary>
		/// Gets or sets the encrypt.
		/// </summary>
		/// <value>The encrypt.</value>
		[JsonProperty("encrypt")]
		public bool Encrypt
		{
			get
			{
				return this.encrypt;
			}
			set
			{
				this.encrypt = value;
			}
		}

		/// <summary>
		/// Missing in the payload leaves false.
		/// </summary>
		private bool encrypt;

		/// <summary>
		/// Gets or sets the ping interval.
		/// </summary>
		/// <value>The ping interval.</value>
		[JsonProperty("pingInterval")]
		public int PingInterval
		{
			get
			{
				return this.pingInterval;
			}
			set
			{
				this.pingInterval = value;
			}
		}

		/// <summary>
		/// Kept as the raw number from the response; its unit is not converted here.
		/// </summary>
		private int pingInterval;

		/// <summary>
		/// Gets or sets the ping timeout.
		/// </summary>
		/// <value>The ping timeout.</value>
		[JsonProperty("pingTimeout")]
		public int PingTimeout
		{
			get
			{
				return this.pingTimeout;
			}
			set
			{
				this.pingTimeout = value;
			}
		}

		/// <summary>
		/// Kept as sent, like PingInterval; no relation between the two is checked.
		/// </summary>
		private int pingTimeout;

		/// <summary>
		/// Gets a value indicating whether this <see cref="InstanceServer" /> is websoket protocol.
		/// </summary>
		/// <value><c>true</c> if websoket protocol; otherwise, <c>false</c>.</value>
		public bool IsWebsoketProtocol
		{
			get
			{
				// Exact, case-sensitive comparison; a protocol that differs only in letter case
				// counts as not WebSocket.
				return this.Protocol == StringTable.WebSocketProtocol();
			}
		}
	}
}
