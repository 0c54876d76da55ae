/*
 * Holds a subscription topic with an optional value and renders it as topic or topic:value.
 * TryParse does the reverse: it splits on colons, matches the first part against the EnumMember
 * text of BitmexTopicType, and keeps the second part as Value.
 */
using System;
using Bitmex.Api.Extensions;

namespace Bitmex.Api.Business.Commands.Arguments
{
	public class BitmexTopicArgumentContainer : IBitmexCommandArgumentContainer
	{
		public object Argument => Value == null
			? Type.GetEnumMember()
			: $"{Type.GetEnumMember()}:{Value}";

		public BitmexTopicType Type { get; set; }
		public string Value { get; set; }


		public static bool TryParse(string text, out BitmexTopicArgumentContainer topicArgumentContainer)
		{
			topicArgumentContainer = null;

			if (string.IsNullOrEmpty(text))
			{
				return false;
			}

			try
			{
				var split = text.Split(':');
				if (split.Length == 0)
				{
					return false;
				}

				if (!split[0].TryParseEnum<BitmexTopicType, System.Runtime.Serialization.EnumMemberAttribute>(a => a.Value, out var type))
				{
					return false;
				}

				topicArgumentContainer = new BitmexTopicArgumentContainer
				{
					Type = type,
				};

				// Only the second part is kept, so quote:A:B gives Value A and drops B.
				if (split.Length > 1)
				{
					topicArgumentContainer.Value = split[1];
				}
			}
			catch
			{
				return false;
			}

			return true;
		}

		public override string ToString() => Argument.ToString();
	}
}
