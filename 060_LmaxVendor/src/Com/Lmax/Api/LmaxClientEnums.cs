using System;
using System.Collections.Concurrent;
using LmaxClientLibrary.Api;
using LmaxClientLibrary.Events;
using LmaxClientLibrary.Events.MarketData;
using LmaxClientLibrary.Session;
using QuickFix;
using QuickFix.FIX44;
using DataSourceException = LmaxClientLibrary.Exceptions.DataSourceException;
using ResultCodeEnum = LmaxClientLibrary.Session.ResultCodeEnum;

#pragma warning disable CS0169, CS8632, CS8618, CS0618, CS0067, CS0414, CS8625, CS0168, CS8604, CS0612, CS0628
#nullable disable

namespace Com.Lmax.Api
{
    /// <summary>
    /// Type of LMAX client to be created: NET or NET and FIX (hybrid).
    /// </summary>
    public enum LmaxClientConnectionType
    {
        /// <summary>
        /// NET is 0, so an unset LmaxClientConnectionType means the native-only client without FIX.
        /// </summary>
        NET,
        NET_AND_FIX
    }

    /// <summary>
    /// Type of session under FIX connection.
    /// </summary>
    public enum LmaxFixClientType
    {
        /// <summary>
        /// Trade is 0 and is the default value of LmaxFixClientType.
        /// </summary>
        Trade,
        Market
    }

    /// <summary>
    /// Represents a delegate used to wait for an exit action.
    /// </summary>
    /// <remarks>This delegate allows the caller to define a custom condition or operation that determines
    /// when to exit a waiting state.</remarks>
    /// <returns>true to stop waiting and continue execution; otherwise, false to keep waiting.</returns>
    public delegate bool ExitWaitDelegate();

    /// <summary>
    /// Represents the status of an order.
    /// </summary>
    public enum OrderStatus
    {
        /// <summary>
        /// The order has been created but not yet been processed.
        /// </summary>
        New,

        /// <summary>
        /// The order is awaiting a replacement due to changes in quantity, price, or other attributes.
        /// </summary>
        Replace,

        /// <summary>
        /// The order has been fully executed and no further action is required.
        /// </summary>
        Filled
    }
}
