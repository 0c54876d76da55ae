/*
 * Declares the only move position an exchange times item supports: ToTop.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Obsolete.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using ExchangeTimesPanel.Models;

namespace ExchangeTimesPanel.Models
{
    internal enum MovePosition
    {
        ToTop,
    }
}
