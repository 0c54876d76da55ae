/*
 * Declares the enumerations for alerts, bars, callbacks, connections, updates, searches and
 * subscriptions, plus internal state and event sets for connections, sessions and requests. Every
 * enum has a zero member, so a default-initialized field takes Undefined, None, Any, Equals or the
 * initial state. SubscriptionFlags is the only bit set meant to be combined.
 */
using System;

namespace com.prideren.rapi
{
    public enum AlertType
    {
        Undefined = 0,
        ConnectionOpened = 1,
        ConnectionClosed = 2,
        ConnectionBroken = 3,
        LoginComplete = 4,
        LoginFailed = 5,
        ServiceError = 6,
        ForcedLogout = 7,
        QuietHeartbeat = 8,
        TradingDisabled = 9,
        TradingEnabled = 10,
        ShutdownSignal = 11
    }

    public enum BarType
    {
        Undefined = 0,
        Range = 1,
        Tick = 2,
        Volume = 3,
        Second = 4,
        Minute = 5,
        Daily = 6,
        Weekly = 7
    }

    public enum CallbackType
    {
        Undefined = 0,
        Image = 1,
        Update = 2,
        History = 3
    }

    internal enum ConnEvent
    {
        LoginEnter = 0,
        LoginExitOk = 1,
        LoginExitNotOk = 2,
        LogoutEnter = 3,
        LogoutExitOk = 4,
        LogoutExitNotOk = 5,
        ConnOpened = 6,
        ConnClosed = 7,
        ConnBroken = 8,
        QuietHeartbeat = 9,
        WeltenoLoginOk = 10,
        WeltenoLoginNotOk = 11,
        ForcedLogout = 12
    }

    internal enum ConnState
    {
        NotLoggedIn = 0,
        InLoginRoutine = 1,
        LoginInProgress = 2,
        LoginFailed = 3,
        LoggedIn = 4,
        InLogoutRoutine = 5,
        LogoutFailed = 6
    }

    public enum ConnectionId
    {
        Undefined = 0,
        MarketData = 1,
        TradingSystem = 2,
        History = 3,
        PnL = 4,
        Repository = 5
    }

    public enum DboUpdateType
    {
        Undefined = 0,
        Image = 1,
        New = 2,
        Change = 3,
        Delete = 4
    }

    internal enum RqState
    {
        Init = 0,
        RqSent = 1,
        RpRcvd = 2
    }

    public enum SearchField
    {
        Any = 0,
        Exchange = 1,
        ProductCode = 2,
        InstrumentType = 3,
        Symbol = 4,
        Description = 5,
        ExpirationDate = 6
    }

    public enum SearchOperator
    {
        Equals = 0,
        Contains = 1,
        StartsWith = 2,
        EndsWith = 3
    }

    internal enum SessionEvent
    {
        LoginEnter = 0,
        LoginExitWaitForConnEvents = 1,
        LoginExitDontWaitForConnEvents = 2,
        LogoutEnter = 3,
        LogoutExit = 4,
        ShutdownEnter = 5,
        ShutdownExit = 6
    }

    /// <summary>
    /// Mirrors SessionEvent but inserts LoginOk and LoginNotOk at 3 and 4, shifting every later
    /// member by two. For example, LogoutEnter is 3 in SessionEvent but 5 here, so the numbers do
    /// not match across the two enums.
    /// </summary>
    internal enum SessionEvent2
    {
        LoginEnter = 0,
        LoginExitWaitForConnEvents = 1,
        LoginExitDontWaitForConnEvents = 2,
        LoginOk = 3,
        LoginNotOk = 4,
        LogoutEnter = 5,
        LogoutExit = 6,
        ShutdownEnter = 7,
        ShutdownExit = 8
    }

    /// <summary>
    /// LoggedIn is 3 and LoginFailed is 4 here, the reverse of ConnState, so do not compare the two
    /// by number.
    /// </summary>
    internal enum SessionState
    {
        NotLoggedIn = 0,
        InLoginRoutine = 1,
        LoginInProgress = 2,
        LoggedIn = 3,
        LoginFailed = 4,
        InLogoutRoutine = 5,
        LogoutInProgress = 6,
        InShutdownRoutine = 7,
        Shutdown = 8
    }

    /// <summary>
    /// Same names and values as SessionState, so a numeric cast maps each member to its same-named
    /// counterpart.
    /// </summary>
    internal enum SessionState2
    {
        NotLoggedIn = 0,
        InLoginRoutine = 1,
        LoginInProgress = 2,
        LoggedIn = 3,
        LoginFailed = 4,
        InLogoutRoutine = 5,
        LogoutInProgress = 6,
        InShutdownRoutine = 7,
        Shutdown = 8
    }

    /// <summary>
    /// Marked Flags so members combine with |; for example, Prints | Quotes is 3, and a bitwise AND
    /// tests for one flag.
    /// </summary>
    [Flags]
    public enum SubscriptionFlags
    {
        None = 0,
        Prints = 1,
        Quotes = 2,
        Best = 4,
        Close = 8,
        PrintsCond = 16,
        Settlement = 32,
        Open = 64,
        MarketMode = 128,
        HighLow = 256,
        TradeVolume = 512,
        ClosingIndicator = 1024,
        OpeningIndicator = 2048,
        OpenInterest = 4096,
        RefData = 8192,
        MidPrice = 16384,
        HighBidLowAsk = 32768,
        PriceLimit = 65536,
        ProjectedSettlement = 131072,
        /// <summary>
        /// 262143 is the OR of the eighteen single-bit flags from Prints (1) to ProjectedSettlement
        /// (131072), that is 2^18 - 1; a new flag stays outside All unless All is raised.
        /// </summary>
        All = 262143
    }

    public enum UpdateType
    {
        Undefined = 0,
        Solo = 1,
        Begin = 2,
        Middle = 3,
        End = 4,
        Clear = 5,
        Aggregated = 6
    }
}
