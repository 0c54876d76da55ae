/*
 * Socket command with an operation and an argument list, which also serves as its own response key
 * when waiting for replies. Arguments live in a lazily created list. The JSON Args property reads
 * them back as raw objects and, during deserialization, wraps each incoming string, int or long in
 * the matching container. Equality compares the operation and then the raw arguments in order, so
 * a reply that echoes the request matches the sent command.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bitmex.Api.Business.Commands.Arguments;
using Newtonsoft.Json;
using Mitano.Utilities.ResponseWaiter;

namespace Bitmex.Api.Business.Commands
{
	public class BitmexCommand : IRequest<BitmexCommand>
	{
		private readonly Lazy<List<IBitmexCommandArgumentContainer>> arguments;

		[JsonProperty("op")]
		public BitmexCommandType Type { get; set; }

		[JsonProperty("args")]
		public object[] Args 
		{
			get => Arguments.Select(a => a.Argument).ToArray();

			set
			{
				foreach (var arg in value)
				{
					if (arg is string s)
					{
						// A string that contains a colon is kept only if it parses as a topic;
						// values of any other type are not added.
						if (s.Contains(":"))
						{
							if (BitmexTopicArgumentContainer.TryParse(s, out var topicContainer))
							{
								this.arguments.Value.Add(topicContainer);
							}
						}
						else
						{
							this.arguments.Value.Add(new GenericBitmexCommandArgumentContainer<string>(s));
						}
					}
					else if (arg is int i)
					{
						this.arguments.Value.Add(new GenericBitmexCommandArgumentContainer<int>(i));
					}
					else if (arg is long l)
					{
						this.arguments.Value.Add(new GenericBitmexCommandArgumentContainer<long>(l));
					}
				}
			}
		}

		[JsonIgnore]
		public IBitmexCommandArgumentContainer[] Arguments
		{
			// Reading before any argument has been added returns an empty array without creating
			// the list.
			get => arguments.IsValueCreated ? arguments.Value.ToArray() : new IBitmexCommandArgumentContainer[0];

			set => arguments.Value.AddRange(value);
		}

		/// <summary>
		/// The command itself is the key, so Equals and GetHashCode decide which reply matches it.
		/// </summary>
		BitmexCommand IRequest<BitmexCommand>.ResponseKey => this;


		public BitmexCommand()
		{
			arguments = new Lazy<List<IBitmexCommandArgumentContainer>>();
		}


		public override bool Equals(object obj)
		{
			if (!(obj is BitmexCommand command))
			{
				return false;
			}

			if (Type != command.Type)
			{
				return false;
			}

			if (Args.Length != command.Args.Length)
			{
				return false;
			}

			for (int i = 0; i < Args.Length; i++)
			{
				if (!Args[i].Equals(command.Args[i]))
				{
					return false;
				}
			}


			return true;
		}
		
		public override int GetHashCode()
		{
			var hashCode = -1714098479;
			
			hashCode = hashCode * -1521134295 + Type.GetHashCode();

			if (Args != null)
			{
				foreach (var t in Args)
				{
					hashCode = hashCode * -1521134295 + t.GetHashCode();
				}
			}

			return hashCode;
		}
	}
}
