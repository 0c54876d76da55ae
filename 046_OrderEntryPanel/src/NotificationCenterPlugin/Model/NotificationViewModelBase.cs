/*
 * Shared notification data: init-only title, message, time and category name, plus a deal ticket
 * that can be replaced later.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace NotificationCenterPlugin.Model
{
    internal abstract class NotificationViewModelBase
    {
        public string Title { get; init; }
        public string Message { get; init; }
        public DateTime Time { get; init; }
        public string CategoryName { get; init; }
        public DealTicket DealTicket { get; set; }
    }
}
