using static KuCoinVendor.Strings;
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
namespace KuCoinVendor.Api.Models
{
	/// <summary>
	/// Base model for subscribe and unsubscribe request.
	/// </summary>
	internal class SubscriptionRequest
	{
		/// <summary>
		/// Last subscription id for subscribe and unsubscribe request.
		/// </summary>
		[JsonIgnore]
		private static long lastId;

		/// <summary>
		/// Gets the symbols.
		/// </summary>
		/// <value>The symbols.</value>
		[JsonIgnore]
		public IList<string> Symbols
		{
			get
			{
				return this.symbols;
			}
		}

		[JsonIgnore]
		private readonly List<string> symbols;

		/// <summary>
		/// Gets a value indicating whether this instance is subscribe request.
		/// </summary>
		/// <value><c>true</c> if this instance is subscribe; otherwise, <c>false</c>.</value>
		[JsonIgnore]
		public bool IsSubscribe
		{
			get
			{
				return this.isSubscribe;
			}
			private set
			{
				this.isSubscribe = value;
			}
		}

		private bool isSubscribe;

		/// <summary>
		/// Gets a value indicating whether this instance is batch supported.
		/// </summary>
		/// <value>
		///   <c>true</c> if this instance is batch supported; otherwise, <c>false</c>.
		/// </value>
		[JsonIgnore]
		public bool IsBatchSupported
		{
			get
			{
				return this.isBatchSupported;
			}
			internal set
			{
				this.isBatchSupported = value;
			}
		}

		private bool isBatchSupported;

		/// <summary>
		/// Gets or sets the request id. This id should be an unique string to identify the request. Response will contain the same id.
		/// </summary>
		/// <value>The identifier.</value>
		[JsonProperty("id")]
		public long Id
		{
			get
			{
				return this.id;
			}
			private set
			{
				this.id = value;
			}
		}

		private long id;

		/// <summary>
		/// Gets or sets the type.
		/// </summary>
		/// <value>The type.</value>
		[JsonProperty("type")]
		public string Type
		{
			get
			{
				return this.type;
			}
			private set
			{
				this.type = value;
			}
		}

		private string type;

		/// <summary>
		/// Gets or sets the topic.
		/// </summary>
		/// <value>The topic.</value>
		[JsonProperty("topic")]
		public string Topic
		{
			get
			{
				return this.topic;
			}
			private set
			{
				this.topic = value;
			}
		}

		private string topic;

		/// <summary>
		/// Gets or sets the base topic.
		/// </summary>
		/// <value>The base topic.</value>
		public string BaseTopic
		{
			get
			{
				return this.baseTopic;
			}
			set
			{
				this.baseTopic = value;
				// Setting the base topic rebuilds Topic, so the base topic and symbols may be set
				// in either order.
				this.Topic = this.GetFullTopic();
			}
		}

		private string baseTopic;

		/// <summary>
		/// Gets or sets a value indicating whether this <see cref="SubscriptionRequest" /> is private channel.
		/// </summary>
		/// <value><c>true</c> if private channel; otherwise, <c>false</c>.</value>
		[JsonProperty("privateChannel")]
		public bool PrivateChannel
		{
			get
			{
				return this.privateChannel;
			}
			set
			{
				this.privateChannel = value;
			}
		}

		private bool privateChannel;

		/// <summary>
		/// Gets or sets a value indicating whether [need response].
		/// </summary>
		/// <value><c>true</c> if [need response]; otherwise, <c>false</c>.</value>
		[JsonProperty("response")]
		public bool NeedResponse
		{
			get
			{
				return this.needResponse;
			}
			set
			{
				this.needResponse = value;
			}
		}

		private bool needResponse;

		/// <summary>
		/// Initializes a new instance of the <see cref="SubscriptionRequest" /> class.
		/// </summary>
		/// <param name="isSubscribe">if set to <c>true</c> [is subscribe].</param>
		public SubscriptionRequest(bool isSubscribe)
		{
			if (isSubscribe)
			{
				this.Type = StringTable.SubscribeType();
			}
			else
			{
				this.Type = StringTable.UnsubscribeType();
			}
			this.IsSubscribe = isSubscribe;
			// Interlocked keeps ids unique across threads; the counter is static, so ids rise
			// across all requests in the process, starting at 1.
			this.Id = Interlocked.Increment(ref SubscriptionRequest.lastId);
			// Requests start on public channels and ask for a response; callers may change both
			// afterwards.
			this.PrivateChannel = false;
			this.NeedResponse = true;
			this.symbols = new List<string>();
		}

		/// <summary>
		/// Adds the symbol.
		/// </summary>
		/// <param name="symbol">The symbol.</param>
		internal void AddSymbol(string symbol)
		{
			// Adding a symbol twice is ignored, so the topic never lists the same symbol twice.
			if (!this.symbols.Contains(symbol))
			{
				this.symbols.Add(symbol);
			}
			// Topic is rebuilt on every call, even for a duplicate, so it always matches the
			// current base topic and symbols.
			this.Topic = this.GetFullTopic();
		}

		/// <summary>
		/// Gets the full topic.
		/// </summary>
		/// <returns>System.String.</returns>
		private string GetFullTopic()
		{
			// A null BaseTopic appends nothing, so the topic then starts with the separator.
			StringBuilder stringBuilder = new StringBuilder().Append(this.BaseTopic);
			// The topic separator is written only when there is at least one symbol; with no
			// symbols the topic equals the base topic.
			if (this.symbols.Count > 0)
			{
				stringBuilder.Append(StringTable.TopicSeparator());
			}
			for (int i = 0; i < this.symbols.Count; i++)
			{
				stringBuilder.Append(this.symbols[i]);
				// The symbol separator goes between symbols only, with none after the last; three
				// symbols give base, separator, then a, sep, b, sep, c.
				if (i != this.symbols.Count - 1)
				{
					stringBuilder.Append(StringTable.SymbolSeparator());
				}
			}
			return stringBuilder.ToString();
		}
	}
}
