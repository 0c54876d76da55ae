using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.Extensions;

public static class AlertsManagerExtensions
{
    /// <summary>
    /// Method allows to create new Price alert monitor.
    /// Please note Alert monitor will be automatically disabled after triggering.
    /// </summary>
    /// <param name="manager">The alert manager instance.</param>
    /// <param name="symbol">Target symbol to track</param>
    /// <param name="priceType">Price type</param>
    /// <param name="condition">Alert condition</param>
    /// <param name="price">Alert target price</param>
    /// <returns>Returns IPriceAlertMonitor instance.</returns>
    public static IPriceAlertMonitor CreatePriceAlert(this IAlertsManager manager, Symbol symbol, PriceType priceType, ExpressionOperandCondition condition, double price)
    {
        // The defaults notify, play the default sound and disable the monitor after it fires. For
        // example, a Bid price of 1.5 gives the text "Bid price has been crossed 1.5". The double
        // is formatted with the current culture.
        var priceAlertParameters = new PriceAlertMonitorParameters()
        {
            Symbol = symbol,
            PriceType = priceType,
            Condition = condition,
            Price = price,
            SendNotification = true,
            NotificationText = $"{priceType} price has been crossed {price}",
            PlaySound = true,
            SoundPath = Sound.DefaultAlert,
            UseCustomDescription = false,
            CustomDescription = null,
            AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable
        };

        return manager.CreatePriceAlert(priceAlertParameters);
    }

    /// <summary>
    /// Method allows to create new Price alert monitor.
    /// </summary>
    /// <param name="manager">The alert manager instance.</param>
    /// <param name="parameters">Price alert monitor parameters</param>
    /// <returns>Returns IPriceAlertMonitor instance.</returns>
    public static IPriceAlertMonitor CreatePriceAlert(this IAlertsManager manager, PriceAlertMonitorParameters parameters)
    {
        var alertParameters = new AlertMonitorParameters(parameters);
        // Returns null if the manager creates a monitor that isn't an IPriceAlertMonitor.
        return manager.Create(alertParameters) as IPriceAlertMonitor;
    }

    /// <summary>
    /// Method allows to edit existing Price alert monitor.
    /// </summary>
    /// <param name="manager">The alert manager instance.</param>
    /// <param name="alertMonitorId">Target alert id</param>
    /// <param name="parameters">Price alert monitor parameters</param>
    public static void Edit(this IAlertsManager manager, string alertMonitorId, PriceAlertMonitorParameters parameters)
    {
        // The new parameters are passed whole, so every field of the monitor is taken from them.
        var alertParameters = new AlertMonitorParameters(parameters);
        manager.Edit(alertMonitorId, alertParameters);
    }
}
