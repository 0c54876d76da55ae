// The trades-journal export client the trades panel names (UsersAudit.UsersAuditManager, UserTradeInfoImport); it is
// absent and is written from its caller: it posts the trades as a JSON array to the gateway, with the user's token.
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Threading;

namespace UsersAudit
{
    /// <summary>One trade as the journal takes it.</summary>
    public class UserTradeInfoImport
    {
        public string tradeId { get; set; }
        public string date { get; set; }
        public string symbolName { get; set; }
        public string accountName { get; set; }
        public double price { get; set; }
        public double quantity { get; set; }
        public string side { get; set; }
        public double pnl { get; set; }
        public double grossPnl { get; set; }
        public double fee { get; set; }
    }

    internal class UsersAuditManager
    {
        private readonly string gatewayUrl;
        private readonly string accessToken;

        public UsersAuditManager(string gatewayUrl, string accessToken)
        {
            this.gatewayUrl = gatewayUrl;
            this.accessToken = accessToken;
        }

        /// <summary>Posts the trades to the gateway's trades address; a refused post throws.</summary>
        public void SendTradeInfo(UserTradeInfoImport[] trades, CancellationToken token)
        {
            using var httpClient = new HttpClient();
            if (!string.IsNullOrEmpty(this.accessToken))
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", this.accessToken);
            using var response = httpClient.PostAsJsonAsync(this.gatewayUrl.TrimEnd('/') + "/trades", trades, token).Result;
            response.EnsureSuccessStatusCode();
        }
    }
}
