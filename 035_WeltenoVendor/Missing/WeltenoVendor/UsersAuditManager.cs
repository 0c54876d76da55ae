using System.Net.Http;
using System.Net.Http.Json;

namespace UsersAudit
{
    /// <summary>
    /// The user-audit client (absent from the repository), written from the vendor's calls: it posts the user's login
    /// (name, live or demo, brand) and trades (e-mail, live or demo, quantity) as JSON to the audit address, with the
    /// caller's token.
    /// </summary>
    internal class UsersAuditManager
    {
        private readonly string url;
        private readonly string name;
        private readonly string token;

        public UsersAuditManager(string url, string name, string token)
        {
            this.url = url;
            this.name = name;
            this.token = token;
        }

        public void SendUserInfo(string userName, bool isLive, string brandName, CancellationToken cancellationToken) =>
            this.Post("user", new { name, userName, isLive, brandName }, cancellationToken);

        public void SendTradeInfo(string email, bool isLive, double quantity) =>
            this.Post("trade", new { name, email, isLive, quantity }, CancellationToken.None);

        private void Post(string path, object body, CancellationToken cancellationToken)
        {
            using var http = new HttpClient();
            using var request = new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(url), path)) { Content = JsonContent.Create(body) };
            request.Headers.TryAddWithoutValidation("Authorization", "Bearer " + token);
            http.Send(request, cancellationToken).EnsureSuccessStatusCode();
        }
    }
}
