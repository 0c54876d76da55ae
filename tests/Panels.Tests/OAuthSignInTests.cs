using System.Net;
using System.Reflection;
using Duende.IdentityModel.OidcClient;
using OAuthServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>
/// The sign-in of a connection's OAuth setting (the core's OAuthSignIn) on 035's miriNex connection, against the
/// sign-in service's stand-in (stubs/OAuthServer). The test begins behind the host: 037's Application.CreateBrowser
/// asks for a plugin by a hidden name (a marker, no plugin), so the core is handed a creator that makes 046's
/// OAuthPlugin in a headless window, as the host would. The test plays the user and the browser. The vendor's Connect
/// then stops at its licence check (refused).
/// </summary>
public class OAuthSignInTests
{
    private sealed class HostBrowserCreator : IOAuthBrowserCreator
    {
        public readonly List<OAuthPlugin.OAuthPlugin> Plugins = new();

        public IOAuthBrowserControl CreateBrowser(bool showBrowserWindow)
        {
            Headless.InstallApplication();
            var plugin = (OAuthPlugin.OAuthPlugin)PanelTests.FindPanels()["OAuthPlugin"].CreatePlugin();
            plugin.Window = DispatchProxy.Create<INativeWindow, TablePanelHost>();
            plugin.Initialize();
            lock (this.Plugins)
                this.Plugins.Add(plugin);
            return plugin;
        }
    }

    [Fact]
    public void Connecting_signs_in_through_the_hosts_browser_and_keeps_the_token_in_the_OAuth_setting()
    {
        using var server = new OAuthTestServer();
        var result = Connect(server, (plugin, browser) =>
        {
            // the sign-in page shown in the plugin's browser signs in, the service redirects, the browser loads the
            // redirect address
            using var http = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false });
            var answer = http.GetAsync(browser.Loads[0]).GetAwaiter().GetResult();
            Assert.Equal(HttpStatusCode.Redirect, answer.StatusCode);
            Headless.RaiseEvent(browser, nameof(IHTMLNativeControl.BrowserLoaded), new NativeWebBrowserEventArgs(answer.Headers.Location!.ToString()));
        });

        Assert.Equal(server.IssuedAccessTokens.Single(), result.AccessToken);
        Assert.NotNull(result.RefreshToken);
    }

    [Fact]
    public void Closing_the_sign_in_window_connects_without_a_token()
    {
        using var server = new OAuthTestServer();
        var result = Connect(server, (plugin, browser) => Headless.RaiseEvent(plugin.Window, nameof(INativeWindow.ClosedNative)));

        Assert.Null(result.AccessToken);
        Assert.Empty(server.IssuedAccessTokens);
    }

    /// <summary>Connects a new miriNex connection whose sign-in endpoints are the server's; the user acts on the shown page.</summary>
    private static OAuthResult Connect(OAuthTestServer server, Action<OAuthPlugin.OAuthPlugin, Headless> user)
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.First(i => i.VendorName == "miriNexV20Vendor");
        var connection = Core.Instance.Connections.CreateConnection(info, null);
        var setting = connection.Settings.ExpandGroups().OfType<SettingItemOAuth>().Single();
        var provider = ((OidcClientOptions)setting.Options).ProviderInformation;
        provider.AuthorizeEndpoint = server.AuthorizeEndpoint;
        provider.TokenEndpoint = server.TokenEndpoint;

        var creator = new HostBrowserCreator();
        var hostCreator = Core.Instance.OAuthBrowserCreator;
        Core.Instance.OAuthBrowserCreator = creator;
        try
        {
            var connecting = Task.Run(connection.Connect);
            var deadline = DateTime.UtcNow.AddSeconds(60);
            OAuthPlugin.OAuthPlugin plugin;
            while ((plugin = Shown(creator)) == null && DateTime.UtcNow < deadline)
                Thread.Sleep(50);
            Assert.NotNull(plugin);
            user(plugin, Browser(plugin));

            Assert.True(connecting.Wait(TimeSpan.FromSeconds(60)));
            Assert.False(connecting.Result.Success);
            return (OAuthResult)setting.Value;
        }
        finally
        {
            Core.Instance.OAuthBrowserCreator = hostCreator;
            connection.Disconnect();
            Core.Instance.Connections.RemoveConnection(connection);
        }
    }

    private static Headless Browser(OAuthPlugin.OAuthPlugin plugin)
        => (Headless)typeof(OAuthPlugin.OAuthPlugin).GetField("contentBrowser", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(plugin);

    /// <summary>The plugin whose browser has been told to load the sign-in page.</summary>
    private static OAuthPlugin.OAuthPlugin Shown(HostBrowserCreator creator)
    {
        lock (creator.Plugins)
            return creator.Plugins.FirstOrDefault(p => { var loads = Browser(p).Loads; lock (loads) return loads.Count > 0; });
    }
}
