/*
 * Contract for a source of the current account that raises AccountChanged.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace EventTradingPanel
{
    interface IAccountHolder
    {
        event Action AccountChanged;
        Account CurrentAccount { get; }
    }
}
