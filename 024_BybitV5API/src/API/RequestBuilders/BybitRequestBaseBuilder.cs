/*
 * Base of the request builders, keeping parameters in a SortedDictionary so they always iterate in
 * key order. Values enter as strings or booleans, and doubles are formatted to strings first.
 * GetParamsQuery renders them as key=value pairs, and the private builder signs that same string,
 * so a stable order matters. Dispose only clears the parameters.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace BybitV5API.API.RequestBuilders
{
    public abstract class BybitRequestBaseBuilder : IDisposable
    {
        protected readonly SortedDictionary<string, object> parameters;

        public virtual IDictionary<string, object> Parameters => parameters;

        public BybitRequestBaseBuilder()
        {
            parameters = new SortedDictionary<string, object>();
        }

        protected void AddOrUpdateParameterPrivate(string key, bool value)
        {
            parameters[key] = value;
        }

        protected void AddOrUpdateParameterPrivate(string key, double value)
        {
            // Fixed-point invariant format with up to 30 decimals and no exponent, so 0.0000001
            // stays 0.0000001 rather than 1E-07, and 2.50 becomes 2.5.
            AddOrUpdateParameterPrivate(key, value.ToString("0.##############################", System.Globalization.CultureInfo.InvariantCulture));
        }

        protected  void AddOrUpdateParameterPrivate(string key, string invariantValue)
        {
            parameters[key] = invariantValue;
        }

        internal string BuildGetRequest(string url)
        {
            StringBuilder urlBuilder = new StringBuilder()
                .Append(url)
                .Append('?')
                .Append(GetParamsQuery());
            return urlBuilder.ToString();
        }

        public virtual void Dispose()
        {
            parameters.Clear();
        }

        protected string GetParamsQuery()
        {
            StringBuilder urlQuery = new StringBuilder();
            int counter = 0;

            foreach (KeyValuePair<string, object> pair in parameters)
            {
                // Booleans are lower-cased as in the signed POST collection, and other values are
                // appended through their ToString.
                var value = pair.Value is bool ? pair.Value.ToString()!.ToLowerInvariant() : pair.Value;
                urlQuery.Append(pair.Key)
                    .Append('=')
                    .Append(value);

                // No trailing ampersand: category=linear and symbol=BTCUSDT give
                // category=linear&symbol=BTCUSDT, and an empty dictionary gives an empty string.
                if (counter < parameters.Count - 1) urlQuery.Append('&');
                counter++;
            }

            return urlQuery.ToString();
        }
    }
}
