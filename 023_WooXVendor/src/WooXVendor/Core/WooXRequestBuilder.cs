/*
 * Builds and signs private request parameters. Values are stored in the inherited sorted map and
 * read back in three ways: as a query string for URLs and non-V3 signatures, as flat strings
 * through GetParameters, or as a body map through GetBodyParameters, which keeps nested lists of
 * child builders. CreateSignature picks its payload from Version and signs it with the secret key,
 * so every parameter must be added before it is called.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using WooXVendor.API.RequestBuilders;

#nullable disable

namespace WooXVendor.Core
{
    internal class WooXRequestBuilder : WooXVendor.API.RequestBuilders.WooXRequestBaseBuilder
    {
        private readonly string secretKey;

        private readonly HashSet<string> markedParameterKeys;

        private string url;

        private readonly Common.ApiVersion version;

        public string Url
        {
            get
            {
                return this.url;
            }
            private set
            {
                this.url = value;
            }
        }

        public Common.ApiVersion Version
        {
            get
            {
                return this.version;
            }
        }

        /// <summary>
        /// Unlike the inherited BuildUrl, this adds '?' only when the query is not empty.
        /// </summary>
        public string UrlAndQuery
        {
            get
            {
                StringBuilder uri_ = new StringBuilder().Append(this.Url);
                string query_ = this.GetParamsQuery();
                if (!string.IsNullOrEmpty(query_))
                {
                    uri_.Append('?').Append(query_);
                }
                return uri_.ToString();
            }
        }

        /// <summary>
        /// Version defaults to V1, which selects the query-and-timestamp signature form.
        /// </summary>
        public WooXRequestBuilder(string url, string secretKey, Common.ApiVersion version = Common.ApiVersion.V1)
        {
            this.Url = url;
            this.version = version;
            this.secretKey = secretKey;
            this.markedParameterKeys = new HashSet<string>();
        }

        internal WooXRequestBuilder AddParameter(string key, string value, bool mark = false)
        {
            if (mark)
            {
                this.markedParameterKeys.Add(key);
            }
            this.AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal WooXRequestBuilder AddParameter(string key, bool value)
        {
            this.AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        internal WooXRequestBuilder AddParameter(string key, double value)
        {
            this.AddOrUpdateParameterPrivate(key, value);
            return this;
        }

        /// <summary>
        /// Stores a deferred LINQ projection, so each child's parameters are read when the sequence
        /// is enumerated, not when this is called. GetParameters drops such entries while
        /// GetBodyParameters keeps them. Unlike the other overloads this returns nothing, so it
        /// ends a call chain.
        /// </summary>
        internal void AddParameter(string key, List<WooXRequestBuilder> builders)
        {
            this.parameters[key] = builders.Select(x => x.GetParameters());
        }

        internal string CreateSignature(long timestamp, HttpMethod method)
        {
            StringBuilder value_;
            Common.ApiVersion version = this.Version;

            // This condition is true for every version other than V3, so only V3 takes the else
            // branch. For example, parameters a=1 and b=2 with timestamp 1000 give the payload
            // a=1&b=2|1000.
            if (version == Common.ApiVersion.V1 || version != Common.ApiVersion.V3)
            {
                value_ = new StringBuilder()
                    .Append(this.GetParamsQuery())
                    .Append('|')
                    .Append(timestamp);
            }
            else
            {
                // The V3 payload is the timestamp, then the HTTP method name such as POST, then
                // the URL path without host or query, then the body map as JSON when it is not
                // empty.
                value_ = new StringBuilder()
                    .Append(timestamp)
                    .Append(method)
                    .Append(new Uri(this.Url).AbsolutePath);

                IDictionary<string, object> parameters = this.GetBodyParameters();
                if (parameters.Count > 0)
                {
                    value_.Append(JsonConvert.SerializeObject(parameters));
                }
            }

            // The payload is signed with HMAC-SHA256 over its UTF-8 bytes and returned as hex
            // text.
            return Common.HmacSignatureHelper.SignHex(this.secretKey, value_.ToString());
        }

        /// <summary>
        /// Flattens parameters to strings: bools become true or false, nested child-builder lists
        /// are left out, and other values go through invariant-culture conversion.
        /// </summary>
        internal IDictionary<string, string> GetParameters()
        {
            Dictionary<string, string> parameters_ = new Dictionary<string, string>();

            foreach (KeyValuePair<string, object> param_ in this.parameters)
            {
                string value_;
                if (param_.Value is bool boolValue_)
                {
                    value_ = boolValue_.ToString().ToLowerInvariant();
                }
                else if (param_.Value is IEnumerable<IDictionary<string, string>>)
                {
                    continue;
                }
                else
                {
                    value_ = Convert.ToString(param_.Value, CultureInfo.InvariantCulture);
                }

                parameters_[param_.Key] = value_;
            }

            return parameters_;
        }

        /// <summary>
        /// Uses the same conversion as GetParameters but keeps nested child-builder lists as they
        /// are. Bools stay strings, so JSON serialization writes them quoted rather than as JSON
        /// booleans.
        /// </summary>
        internal IDictionary<string, object> GetBodyParameters()
        {
            Dictionary<string, object> parameters_ = new Dictionary<string, object>();

            foreach (KeyValuePair<string, object> param_ in this.parameters)
            {
                object value_;
                if (param_.Value is bool boolValue_)
                {
                    value_ = boolValue_.ToString().ToLowerInvariant();
                }
                else if (param_.Value is IEnumerable<IDictionary<string, string>> collection_)
                {
                    value_ = collection_;
                }
                else
                {
                    value_ = Convert.ToString(param_.Value, CultureInfo.InvariantCulture);
                }

                parameters_[param_.Key] = value_;
            }

            return parameters_;
        }

        /// <summary>
        /// Marked keys are cleared before the base clears the parameter map.
        /// </summary>
        public override void Dispose()
        {
            this.markedParameterKeys.Clear();
            base.Dispose();
        }
    }
}
