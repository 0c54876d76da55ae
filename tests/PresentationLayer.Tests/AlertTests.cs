using System.Net;
using System.Net.Sockets;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Adapters;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace PresentationLayer.Tests;

/// <summary>
/// The monitor's part of a price alert (the host's monitors live in 037): it reads the alert's expression through
/// 007's adapter, follows the symbol's trades through the core's NewLast event, checks the condition with 007's
/// ExpressionOperandConditionExtensions and runs the actions; after they run it disables itself.
/// </summary>
public sealed class TestPriceAlertMonitor : ICurrentSymbol, ICustomActionContext, IDisposable
{
    private readonly PriceAlertMonitorAdapter adapter;
    private readonly IList<ICustomAction> actions;
    private double? previous;

    public bool Enabled { get; private set; } = true;
    public string Name { get; }
    public bool NeedConfirmTrading => false;
    public Symbol CurrentSymbol { get => this.adapter.Symbol; set => throw new NotSupportedException(); }

    public TestPriceAlertMonitor(string name, AlertMonitorParameters parameters, IList<ICustomAction> actions)
    {
        this.Name = name;
        this.adapter = new PriceAlertMonitorAdapter(parameters.ExpressionContainer);
        this.actions = actions;
        foreach (var action in actions.OfType<CustomAction>())
            action.Context = this;
        this.adapter.Symbol.NewLast += this.OnNewLast;
    }

    private void OnNewLast(Symbol symbol, Last last)
    {
        if (!this.Enabled)
            return;
        double current = last.Price, level = this.adapter.Price;
        if (this.previous is double previous && this.adapter.Condition.Check((previous, current), (level, level)))
        {
            this.Dispose();  // AfterExecutionAction.Disable
            foreach (var action in this.actions)
                action.Execute(this);
        }
        this.previous = current;
    }

    public void Dispose()
    {
        if (!this.Enabled)
            return;
        this.Enabled = false;
        this.adapter.Symbol.NewLast -= this.OnNewLast;
    }
}

public class AlertTests
{
    private static AlertMonitorParameters PriceCrossesAbove(Symbol symbol, double level) => new()
    {
        AlertMonitorType = AlertMonitorType.Price,
        ExpressionContainer = new AlertMonitorExpressionContainer(new AlertMonitorBinaryExpression
        {
            LeftOperand = new SymbolOperand(symbol, SymbolField.LAST_PRICE),
            Condition = ExpressionOperandCondition.CrossAbove,
            RightOperand = new CustomDoubleOperand(level),
        }),
        AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable,
    };

    /// <summary>Sets the action's only text setting (its key is one of the hidden strings) through its Settings.</summary>
    private static void SetOnlyTextSetting(CustomAction action, string value)
    {
        var settings = action.Settings;
        settings.OfType<SettingItemString>().Single().Value = value;
        action.Settings = settings;
    }

    [Fact]
    public void PriceCrossingALevelFiresTheMessageActionOnce()
    {
        TestApplication.Install();
        var symbol = TestMarket.AddSymbol("AL");
        var parameters = PriceCrossesAbove(symbol, 101);

        var adapter = new PriceAlertMonitorAdapter(parameters.ExpressionContainer);
        Assert.Same(symbol, adapter.Symbol);
        Assert.Equal(SymbolField.LAST_PRICE, adapter.Parameter);
        Assert.Equal(101, adapter.Price);

        var message = (MessageCustomAction)CustomAction.Create(CustomActionType.Message, null);
        SetOnlyTextSetting(message, "crossed 101");
        Assert.Equal("crossed 101", message.Text);

        var alerts = new List<Alert>();
        void OnAlert(Alert alert) { lock (alerts) alerts.Add(alert); }
        Core.Instance.OnAlert += OnAlert;
        try
        {
            using var monitor = new TestPriceAlertMonitor("price alert", parameters, new ICustomAction[] { message });
            foreach (var price in new[] { 100.0, 100.5, 100.9 })
                TestMarket.Vendor.PushLast(symbol.Id, price);
            Assert.DoesNotContain(alerts, a => a.SymbolName == symbol.Name);

            foreach (var price in new[] { 101.5, 100.0, 102.0, 99.0, 103.0 })  // crosses above three times
                TestMarket.Vendor.PushLast(symbol.Id, price);

            var fired = alerts.Where(a => a.SymbolName == symbol.Name).ToList();
            var alert = Assert.Single(fired);
            Assert.Equal("crossed 101", alert.Text);
            Assert.Equal("price alert", alert.Name);
            Assert.Equal(TestMarket.Connection.Name, alert.ConnectionName);
            Assert.False(monitor.Enabled);
        }
        finally
        {
            Core.Instance.OnAlert -= OnAlert;
        }
    }

    // An alert's webhook action posts its message to its URL setting (its content type is a hidden string whose marker
    // takes a media type's form).
    [Fact]
    public void WebhookActionPostsToItsUrlSetting()
    {
        TestApplication.Install();
        var symbol = TestMarket.AddSymbol("WH");

        int port;
        using (var probe = new TcpListener(IPAddress.Loopback, 0))
        {
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
        }
        string url = $"http://127.0.0.1:{port}/hook/";
        using var listener = new HttpListener();
        listener.Prefixes.Add(url);
        listener.Start();
        var received = Task.Run(async () =>
        {
            var context = await listener.GetContextAsync();
            using var reader = new StreamReader(context.Request.InputStream);
            var result = (context.Request.HttpMethod, context.Request.Url!.AbsolutePath, await reader.ReadToEndAsync());
            context.Response.StatusCode = 200;
            context.Response.Close();
            return result;
        });

        var webhook = (WebhookCustomAction)CustomAction.Create(CustomActionType.Webhook, null);
        SetOnlyTextSetting(webhook, url);     // the URL setting
        var settings = webhook.Settings;      // the message: text with a variable of the symbol
        settings.OfType<SettingItemBigTextArea>().Single().Value = "alert on {name}";
        webhook.Settings = settings;

        var monitor = new TestPriceAlertMonitor("webhook alert", PriceCrossesAbove(symbol, 50), new ICustomAction[] { webhook });
        TestMarket.Vendor.PushLast(symbol.Id, 49);
        TestMarket.Vendor.PushLast(symbol.Id, 51);
        Assert.False(monitor.Enabled);

        Assert.True(received.Wait(TimeSpan.FromSeconds(10)), "the listener on 127.0.0.1 received no request");
        var (method, path, body) = received.Result;
        Assert.Equal("POST", method);
        Assert.Equal("/hook/", path);
        Assert.StartsWith("alert on ", body);
    }

    // A cross compares the operands' previous values with each other, then their current ones: a line that stays above
    // (or below) a rising (or falling) other line has crossed nothing.
    [Fact]
    public void A_cross_is_found_only_where_the_operands_change_sides()
    {
        Assert.False(ExpressionOperandCondition.CrossAbove.Check<double>((1, 3), (0, 2.5)));
        Assert.True(ExpressionOperandCondition.CrossAbove.Check<double>((1, 3), (2, 2.5)));
        Assert.False(ExpressionOperandCondition.CrossBelow.Check<double>((3, 1), (4, 2)));
        Assert.True(ExpressionOperandCondition.CrossBelow.Check<double>((3, 1), (2, 2)));
    }
}
