/*
 * Collects the dates sharing one set of sessions while a container is built; Dispose only empties
 * both lists and releases nothing else.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.SessionsManagers.Models;

class SessionSetBuilder : IDisposable
{
    public List<Session> Sessions { get; set; }

    public List<DateTime> DateTimes { get; set; }

    public SessionSetBuilder()
    {
        Sessions = new List<Session>();
        DateTimes = new List<DateTime>();
    }

    public void Dispose()
    {
        Sessions.Clear();
        DateTimes.Clear();
    }
}
