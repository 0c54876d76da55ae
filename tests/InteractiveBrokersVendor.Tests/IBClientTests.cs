using System.Collections.Concurrent;
using IBApi;
using IBGatewayServer;
using InteractiveBrokersVendor;

namespace InteractiveBrokersVendor.Tests;

public sealed class IBClientTests : IDisposable
{
    private readonly GatewayServer server = new();
    private readonly IBClient client = new();

    private void Connect()
    {
        client.Connect("127.0.0.1", server.Port, 0, CancellationToken.None);
        Assert.True(SpinWait.SpinUntil(() => client.Connected, 60000));
    }

    private static T Wait<T>(BlockingCollection<T> c)
    {
        Assert.True(c.TryTake(out var x, 60000));
        return x;
    }

    [Fact]
    public void Connect_OpensFourConnectionsAndReportsAccounts()
    {
        var accounts = new BlockingCollection<IBMessageManagedAccounts>();
        client.ManagedAccounts = accounts.Add;
        Connect();
        var m = Wait(accounts);
        Assert.Equal(new[] { "DU100001", "DU100002" }, m.AccountsList);
        Assert.True(SpinWait.SpinUntil(() => server.ClientIds.Count == 4, 60000));
        Assert.Equal(new[] { 1, 0, 2, 3 }, server.ClientIds.ToArray());
        Assert.EndsWith("UTC", client.ServerTime);
    }

    [Fact]
    public void UnknownSymbol_RaisesErrorWithRequestId()
    {
        var errors = new BlockingCollection<IBMessageError>();
        client.Error = errors.Add;
        Connect();
        client.RequestContractDetails(31, new Contract { Symbol = "NOPE", SecType = "STK" });
        var e = Wait(errors);
        Assert.Equal(31, e.RequestId);
        Assert.Equal(200, e.ErrorCode);
    }

    [Fact]
    public void PlaceAndCancelOrder_ReportStatuses()
    {
        var statuses = new BlockingCollection<IBMessageOrderStatus>();
        client.OrderStatus = statuses.Add;
        Connect();
        client.PlaceOrder(5, new Contract { ConId = 265598 }, new Order { Action = IBClient.ACTION_BUY, TotalQuantity = 3, OrderType = IBClient.ORDERTYPE_LIMIT, LmtPrice = 180 });
        Assert.Equal(IBClient.ORDER_STATUS_SUBMITTED, Wait(statuses).Status);
        client.CancelOrder(5, new OrderCancel());
        var s = Wait(statuses);
        Assert.Equal(IBClient.ORDER_STATUS_CANCELED, s.Status);
        Assert.Equal("Cancelled", server.OrderStates[5]);
    }

    [Fact]
    public void Disconnect_ClosesAllConnections()
    {
        Connect();
        client.Disconnect();
        Assert.False(client.Connected);
    }

    public void Dispose()
    {
        client.Disconnect();
        client.Dispose();
        server.Dispose();
    }
}
