/*
 * Keeps request parameters in a SortedDictionary so every rendering lists keys in sorted order,
 * which keeps query strings and signed text consistent between calls. Values are formatted only
 * when rendered: bools become lowercase and doubles use the invariant culture. Dispose only
 * empties the map.
 */
using System.Collections.Generic;
using System.Text;
using System.Globalization;

namespace QuaroTro.API.RequestBuilders
{
	public abstract class QuavaBexRequestBaseBuilder : System.IDisposable
	{
		protected readonly SortedDictionary<string, object> parameters;

		/// <summary>
		/// Exposes the live map, not a copy, so changes through it affect later renderings.
		/// </summary>
		public virtual IDictionary<string, object> Parameters => parameters;

		public QuavaBexRequestBaseBuilder()
		{
			parameters = new SortedDictionary<string, object>();
		}

		protected void AddOrUpdateParameterPrivate(string key, bool value)
		{
			parameters[key] = value;
		}

		protected void AddOrUpdateParameterPrivate(string key, double value)
		{
			parameters[key] = value;
		}

		protected void AddOrUpdateParameterPrivate(string key, string invariantValue)
		{
			parameters[key] = invariantValue;
		}

		/// <summary>
		/// An empty map still yields the URL followed by '?'.
		/// </summary>
		internal string BuildUrlWithQuery(string url)
		{
			StringBuilder builtUrl = new StringBuilder().Append(url).Append('?').Append(GetParamsQuery());
			return builtUrl.ToString();
		}

		public virtual void Dispose()
		{
			parameters.Clear();
		}

		protected string GetParamsQuery()
		{
			return ConcatParameters().ToString();
		}

		protected StringBuilder ConcatParameters(string separator = "&")
		{
			var stringBuilder = new StringBuilder();
			int index = 0;

			foreach (KeyValuePair<string, object> pair in parameters)
			{
				// True becomes "true", and 0.5 stays "0.5" even under a comma-decimal culture.
				// Other values go through Append unchanged.
				object toAppend = pair.Value is bool
					? pair.Value.ToString().ToLowerInvariant()
					: (pair.Value is double
						? ((double)pair.Value).ToString(CultureInfo.InvariantCulture)
						: pair.Value);
				stringBuilder.Append(pair.Key).Append('=').Append(toAppend);
				// The separator goes only between entries, so {a=1, b=2} gives "a=1&b=2" with
				// nothing trailing.
				if (index < parameters.Count - 1)
				{
					stringBuilder.Append(separator);
				}
				index++;
			}

			return stringBuilder;
		}
	}
}
