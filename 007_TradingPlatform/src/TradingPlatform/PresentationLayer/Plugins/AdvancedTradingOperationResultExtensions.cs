using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
///     Provides extension methods for handling results of advanced trading operations,
///     including notifying users about the failure of these operations.
/// </summary>
public static class AdvancedTradingOperationResultExtensions
{
    /// <summary>
    /// Shows a trading error for a failed or cancelled result; a null result, a success and any
    /// unknown status are ignored.
    /// </summary>
    public static void NotifyFailure(this AdvancedTradingOperationResult result)
    {
        if (result == null)
        {
            return;
        }
        switch (result.Status)
        {
            default:
                return;
            case AdvancedTradingOperationResultStatus.Success:
                return;
            case AdvancedTradingOperationResultStatus.Error:
                // Errors get a generic prefix in front of the message, because the message alone
                // may lack context.
                Application.Instance.Notifications.ShowTradingError(string.Format("Error while {0}: ", Resources.during_advanced_trading_operation) + result.Message);
                return;
            case AdvancedTradingOperationResultStatus.Cancelled:
                // A cancellation shows its message as it is, with no prefix.
                Application.Instance.Notifications.ShowTradingError(result.Message);
                return;
        }
    }
}
