/*
 * Reflection helpers for enum wire text, exception messages and query strings. TryParseEnum and
 * GetEnumMember are inverse lookups over the attributes on enum fields, and the topic and request
 * builders rely on them to read and write EnumMember text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Web;

namespace Bitmex.Api.Extensions
{
	public static class Extensions
	{
		public static bool TryParseEnum<TEnum, TAttribute>(this string str, Func<TAttribute, string> getAttributeValue, out TEnum enumValue) 
			where TEnum : struct, IConvertible
			where TAttribute : Attribute
		{
			if (!typeof(TEnum).IsEnum)
			{
				throw new ArgumentException("TEnum must be an enumerated type");
			}

			enumValue = default;
			// GetFields also returns the enum's value__ instance field, but that field has no
			// attributes, so the loop skips it.
			var fields = enumValue.GetType().GetFields();
			foreach (var field in fields)
			{
				var attributes = field.GetCustomAttributes(typeof(TAttribute), false);
				if (attributes == null || attributes.Length == 0)
				{
					continue;
				}

				foreach (var attribute in attributes)
				{
					if (attribute is TAttribute enumMermberAttribute)
					{
						if (getAttributeValue(enumMermberAttribute) == str)
						{
							enumValue = (TEnum)field.GetValue(null);
							return true;
						}
					}
				}
			}

			return false;
		}

		public static string GetEnumMember(this Enum value)
		{
			// Falls back to the member name when no EnumMember attribute exists. A value that is
			// not a single named member, such as a combined flag, makes GetField return null, so
			// the next call throws.
			var attributes = value.GetType().GetField(value.ToString()).GetCustomAttributes(typeof(EnumMemberAttribute), false);
			foreach (var attribute in attributes)
			{
				if (attribute is EnumMemberAttribute memberAttribute)
				{
					return memberAttribute.Value;	
				}
			}

			return value.ToString();
		}

		public static string GetDescription(this Enum value)
		{
			var attributes = (DescriptionAttribute[]) value.GetType().GetField(value.ToString()).GetCustomAttributes(typeof(DescriptionAttribute), false);
			return attributes != null && attributes.Length > 0
				? attributes[0].Description
				: value.ToString();
		}

		/// <summary>
		/// Recurses to the innermost exception and returns its message; a null exception gives an
		/// empty string.
		/// </summary>
		public static string GetMessageRecursive(this Exception exception) =>
			exception?.InnerException?.GetMessageRecursive() ?? exception?.Message ?? string.Empty;

		public static string BuildUriString(this IDictionary<string, string> dictionary)
		{
			if (dictionary == null)
			{
				return string.Empty;
			}

			StringBuilder builder = new();
			foreach (var r in dictionary)
			{
				builder.Append($"&{r.Key}={HttpUtility.UrlEncode(r.Value)}");
			}

			// Each pair is prefixed with an ampersand and the leading one is trimmed, so a=1 and
			// b=2 give a=1&b=2. Only values are URL-encoded; keys are not.
			return builder.ToString().TrimStart('&');
		}
	}
}
