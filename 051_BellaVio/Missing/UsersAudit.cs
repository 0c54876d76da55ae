using System.Net.Http;
using System.Text;
using Newtonsoft.Json;

namespace UsersAudit
{
    /// <summary>
    /// The login audit client (absent from the repository), written from its one caller: it posts the user's key,
    /// membership and version as JSON to the audit address, with the given origin.
    /// </summary>
    internal class UsersAuditManager
    {
        private readonly string url;
        private readonly string name;
        private readonly string origin;

        public UsersAuditManager(string url, string name, string origin)
        {
            this.url = url;
            this.name = name;
            this.origin = origin;
        }

        public void SendUserInfo(string licenseKey, bool isMember, string version, CancellationToken cancellationToken)
        {
            using var http = new HttpClient();
            using var request = new HttpRequestMessage(HttpMethod.Post, url)
            {
                Content = new StringContent(JsonConvert.SerializeObject(new { name, licenseKey, isMember, version }), Encoding.UTF8, "application/json")
            };
            request.Headers.TryAddWithoutValidation("Origin", origin);
            http.SendAsync(request, cancellationToken).GetAwaiter().GetResult().EnsureSuccessStatusCode();
        }
    }
}
