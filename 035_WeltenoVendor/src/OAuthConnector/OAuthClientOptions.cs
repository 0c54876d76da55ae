/*
 * Holds OAuth client settings and builds the authorization URL by merging the endpoint's existing
 * query parameters with the non-empty settings.
 */
using System;
using System.Collections.Specialized;
using System.Text.Json.Serialization;
using System.Web;

namespace OAuthConnector
{
    public class OAuthClientOptions
    {
        public string AuthEndpoint { get; set; }
        public string TokenEndpoint { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string Scope { get; set; }
        public string RedirectUri { get; set; }
        public string State { get; set; }
        public string ResponseType { get; set; }


        /// <summary>
        /// AuthEndpoint must be an absolute URI. An endpoint whose query is x=1, with only ClientId
        /// set to abc, yields the same URL with the query x=1&amp;client_id=abc; the collection's
        /// ToString URL-encodes the values.
        /// </summary>
        public string BuildAuthUrl()
        {
            var endpoint = new Uri(this.AuthEndpoint);
            var @params = HttpUtility.ParseQueryString(endpoint.Query);
            this.FillAuthQuery(@params);
            var authUri = new UriBuilder(endpoint)
            {
                Query = @params.ToString()
            };
            return authUri.ToString();
        }

        /// <summary>
        /// Virtual so a subclass can add or change parameters; empty or null settings are left out
        /// rather than sent blank.
        /// </summary>
        protected virtual void FillAuthQuery(NameValueCollection httpValueCollection)
        {
            if (!string.IsNullOrEmpty(this.ClientId))
            {
                httpValueCollection.Add("client_id", this.ClientId);
            }

            if (!string.IsNullOrEmpty(this.RedirectUri))
            {
                httpValueCollection.Add("redirect_uri", this.RedirectUri);
            }

            if (!string.IsNullOrEmpty(this.State))
            {
                httpValueCollection.Add("state", this.State);
            }

            if (!string.IsNullOrEmpty(this.ResponseType))
            {
                httpValueCollection.Add("response_type", this.ResponseType);
            }

            if (!string.IsNullOrEmpty(this.Scope))
            {
                httpValueCollection.Add("scope", this.Scope);
            }
        }
    }
}
