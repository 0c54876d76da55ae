/*
 * Keeps request parameters in a key-sorted map and renders them as a query string, so the output
 * order depends only on the keys and not on the order they were added.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

#nullable disable

namespace WooXVendor.API.RequestBuilders
{
	public abstract class WooXRequestBaseBuilder : IDisposable
	{
		protected readonly SortedDictionary<string, object> parameters;

		public virtual IDictionary<string, object> Parameters
		{
			get
			{
				return this.parameters;
			}
		}

		public WooXRequestBaseBuilder()
		{
			this.parameters = new SortedDictionary<string, object>();
		}

		protected void AddOrUpdateParameterPrivate(string key, bool value)
		{
			this.parameters[key] = value;
		}

		protected void AddOrUpdateParameterPrivate(string key, double value)
		{
			// Invariant culture keeps a decimal point whatever the locale, so 0.5 renders as 0.5
			// and not 0,5.
			this.AddOrUpdateParameterPrivate(key, value.ToString(CultureInfo.InvariantCulture));
		}

		protected void AddOrUpdateParameterPrivate(string key, string invariantValue)
		{
			this.parameters[key] = invariantValue;
		}

		internal string BuildUrl(string url)
		{
			// The '?' is appended even when no parameters are set, so the URL then ends in a bare
			// '?'.
			StringBuilder stringBuilder = new StringBuilder().Append(url).Append('?').Append(this.GetParamsQuery());
			return stringBuilder.ToString();
		}

		public virtual void Dispose()
		{
			this.parameters.Clear();
		}

		protected string GetParamsQuery()
		{
			StringBuilder stringBuilder = new StringBuilder();
			int index = 0;
			foreach (KeyValuePair<string, object> keyValuePair in this.parameters)
			{
				// bool.ToString gives True or False, so bools are lowered to true and false.
				object value = keyValuePair.Value is bool ? keyValuePair.Value.ToString().ToLowerInvariant() : keyValuePair.Value;
				stringBuilder.Append(keyValuePair.Key).Append('=').Append(value);
				// A separator follows every pair but the last, so a=1 and b=2 render as a=1&b=2.
				if (index < this.parameters.Count - 1)
				{
					stringBuilder.Append('&');
				}
				index++;
			}
			return stringBuilder.ToString();
		}
	}
}
