/*
 * Scratch holder pairing one distinct list of sessions with every date that has exactly those
 * sessions; the schedule provider fills it, copies it into arrays, then clears it.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.API.Schedule
{
    internal class SessionsSetTemp : IDisposable
    {
        public List<Session> Sessions { get; set; }
        public List<DateTime> DateTimes { get; set; }

        public SessionsSetTemp()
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
}
