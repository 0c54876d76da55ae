/*
 * Wraps one copy-trading logger event in an EventArgs so it can travel through a standard .NET
 * event.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Misc;

public class LocalCopyTradingEventArgs: EventArgs
{
    public LocalCopyTradingLoggerEvent LoggerEvent { get; }

    public LocalCopyTradingEventArgs(LocalCopyTradingLoggerEvent loggerEvent)
    {
        LoggerEvent = loggerEvent;
    }
}
