/*
 * Notification payload; Priority is set only for limit-reached notices, while plain messages leave
 * Type at its default and Priority null.
 */
using System;

namespace BinanceAPI.Clients.Models.ApiLimits
{
    public class BinanceApiLimiterEventArgs : EventArgs
    {
        public BinanceApiLimiterNotificationType Type { get; set; }
        public BinanceRequestPriority? Priority { get; set; }
        public string Message { get; set; }

        public override string ToString() => $"Type: {Type}, Priority = {Priority}, Message = {Message}";
    }
}
