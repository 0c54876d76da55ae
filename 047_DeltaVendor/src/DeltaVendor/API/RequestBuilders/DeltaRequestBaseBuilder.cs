/*
 * Holds request parameters in a dictionary sorted by key and renders them as a query string.
 * Derived builders add values through the AddOrUpdateParameterPrivate overloads and read them back
 * through GetParamsQuery or ConcatParameters. Setting an existing key replaces its value. Dispose
 * empties the dictionary and leaves the builder usable with no parameters.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

using TradingPlatform.BusinessLayer;

namespace DeltaVendor.API.RequestBuilders;

public abstract class DeltaRequestBaseBuilder : IDisposable
{
	/// <summary>
	/// Sorted with the default string comparer, so query order follows the keys and not the order
	/// they were added.
	/// </summary>
	protected readonly SortedDictionary<string, object> parameters;

	/// <summary>
	/// Returns the same dictionary, not a copy, so changes made through it show up in later
	/// queries.
	/// </summary>
	public virtual IDictionary<string, object> Parameters => parameters;

	public DeltaRequestBaseBuilder()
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

	protected void AddOrUpdateParameterPrivate(string key, object value)
	{
		parameters[key] = value;
	}

	internal string UrlWithQuery(string url)
	{
		StringBuilder stringBuilder = new StringBuilder().Append(url)
		                                                 .Append(GetParamsQuery());

		return stringBuilder.ToString();
	}

	public virtual void Dispose()
	{
		parameters.Clear();
	}

	protected StringBuilder GetParamsQuery()
	{
		// With no parameters the URL is returned unchanged, with no trailing '?'.
		if (parameters.Count == 0)
		{
			return new StringBuilder();
		}

		return ConcatParameters(a.x.냊()).Insert(0, '?');
	}

	protected StringBuilder ConcatParameters(string separator = "&")
	{
		StringBuilder stringBuilder = new StringBuilder();
		int num = 0;
		foreach (KeyValuePair<string, object> parameter in parameters)
		{
			object obj;
			// Bools render as "true" or "false" rather than the "True" or "False" that ToString
			// gives.
			if (parameter.Value is bool)
			{
				obj = parameter.Value.ToString().ToLowerInvariant();
			}
			else
			{
				double num2;
				// Doubles use the invariant culture, so 1.5 stays "1.5" even under a culture that
				// writes a decimal comma.
				if (parameter.Value is double num3)
				{
					num2 = num3;
					obj = num2.ToString(CultureInfo.InvariantCulture);
				}
				else
				{
					// Strings and any other values are appended through their ToString, and no URL
					// encoding is applied to keys or values.
					obj = parameter.Value;
				}
			}

			stringBuilder.Append(parameter.Key)
			             .Append('=')
			             .Append(obj);

			// The separator goes only between pairs. With three parameters it follows the first
			// and second pairs and never the last.
			if (num < parameters.Count - 1)
			{
				stringBuilder.Append(separator);
			}

			num++;
		}

		return stringBuilder;
	}
}
