namespace ProjectXVendor.API.REST.Requests
{
    /// <summary>Order types as the gateway numbers them (an order's and a place request's "type").</summary>
    internal enum ProjectXOrderType
    {
        Unknown = 0,
        Limit = 1,
        Market = 2,
        StopLimit = 3,
        Stop = 4,
        TrailingStop = 5,
        JoinBid = 6,
        JoinAsk = 7
    }
}

namespace ProjectXVendor.API.REST.Models
{
    /// <summary>Order states as the gateway numbers them (an order's "status").</summary>
    internal enum ProjectXOrderStatus
    {
        None = 0,
        Open = 1,
        Filled = 2,
        Cancelled = 3,
        Expired = 4,
        Rejected = 5,
        Pending = 6
    }

    /// <summary>Position directions as the gateway numbers them (a position's "type").</summary>
    internal enum ProjectXPositionType
    {
        Undefined = 0,
        Long = 1,
        Short = 2
    }
}

namespace ProjectXVendor.API.RTD.Models
{
    /// <summary>Kinds of a market-depth entry of the market hub's GatewayDepth message.</summary>
    internal enum GatewayDepthType
    {
        Unknown = 0,
        Ask = 1,
        Bid = 2,
        BestAsk = 3,
        BestBid = 4,
        Trade = 5,
        Reset = 6,
        Low = 7,
        High = 8,
        NewBestBid = 9,
        NewBestAsk = 10,
        Fill = 11
    }
}

namespace ProjectXVendor.API.RTD
{
    /// <summary>The market hub's streams of a contract: quotes, trades, depth.</summary>
    internal enum ProjectXSubscribeType
    {
        Quote,
        Last,
        Level2
    }
}

namespace ProjectXVendor.API.REST.ErrorHandlers
{
    /// <summary>Turns a request's error code into text (ProjectXLoginErrorHandler for the login).</summary>
    internal interface IProjectXErrorHandler
    {
        string GetErrorDescription(int errorCode);
    }
}
