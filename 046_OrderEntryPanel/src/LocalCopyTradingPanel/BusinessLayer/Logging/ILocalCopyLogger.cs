/*
 * Logging contract for local copy trading: four level-specific calls take a connection name and a
 * message, history can be fetched for a from–to span, the output folder can be changed, and the
 * logger is disposable.
 */
using LocalCopyTradingPanel.Misc;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer.Logging;

public interface ILocalCopyLogger : IDisposable
{
    event EventHandler<LocalCopyTradingEventArgs> NewLog;

    void ChangeFolderPath(string folderPath);
    /// <summary>
    /// Leave callerName out, and [CallerMemberName] fills in the calling member's name.
    /// </summary>
    void LogSystem(string connectionName, string message, [CallerMemberName] string callerName = null);
    void LogTrading(string connectionName, string message, [CallerMemberName] string callerName = null);
    void LogError(string connectionName, string errorText, PlaceOrderRequestParameters requestParameters = null, [CallerMemberName] string callerName = null);
    void DebugLog(string connectionName, string message, [CallerMemberName] string callerName = null);
    List<LocalCopyTradingLoggerEvent> GetHistory(DateTime from, DateTime to);
}
