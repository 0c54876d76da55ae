using System.Net;
using System.Net.Sockets;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class ConnectionScreenTests
{
    [Fact]
    public void Connections_screen_connects_the_selected_connection()
    {
        _ = TestMarket.Connection;
        // the vendor-issue page is asked of a free local port (nothing answers) instead of the address the code names
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        typeof(ConnectionScreenPlugin.ConnectionScreenPlugin).Assembly.GetType("ConnectionScreenPlugin.ViewControllers.SelectedConnectionViewController")!
            .GetField("IssuesUrl", BindingFlags.Public | BindingFlags.Static)!.SetValue(null, $"http://127.0.0.1:{port}/{{0}}/issues.xml");

        var info = new ConnectionInfo { Name = "Screen test", VendorName = PanelsTestVendor.VENDOR_NAME, ConnectionId = "screen-test", Group = "Panels tests", Settings = new List<SettingItem>() };
        Core.Instance.Connections.AddConnectionInfo(info);
        var panel = PanelTests.Open<ConnectionScreenPlugin.ConnectionScreenPlugin>("ConnectionScreenPlugin", new PluginParameters { { "PARAMETER", info } });

        Headless.Raise(panel.Window.Browser, "connecttext");

        Connection connection = null;
        for (int i = 0; i < 1200 && connection?.Connected != true; i++, Thread.Sleep(50))
            connection = Core.Instance.Connections.All.FirstOrDefault(c => c.Info?.ConnectionId == "screen-test");
        Assert.True(connection?.Connected);
        connection.Disconnect();
    }
}
