// The login audit client src/MelviRio/MelviRio.cs names (UsersAudit.UsersAuditManager); it is absent and is written
// from its caller: it posts the user's login (name, real or demo, plugin, application) as JSON to the client URL.
// The caller never sends (its client URL is null).
using System.Net.Http.Json;

namespace UsersAudit
{
    internal class UsersAuditManager
    {
        private readonly string pluginId;
        private readonly string pluginName;
        private readonly string appName;

        public UsersAuditManager(string pluginId, string pluginName, string appName)
        {
            this.pluginId = pluginId;
            this.pluginName = pluginName;
            this.appName = appName;
        }

        public void SendUserInfo(string userName, bool isReal, string clientUrl, CancellationToken token)
        {
            using var httpClient = new HttpClient();
            var body = new { user = userName, isReal, pluginId = this.pluginId, plugin = this.pluginName, application = this.appName };
            using var response = httpClient.PostAsJsonAsync(clientUrl, body, token).Result;
            response.EnsureSuccessStatusCode();
        }
    }
}
