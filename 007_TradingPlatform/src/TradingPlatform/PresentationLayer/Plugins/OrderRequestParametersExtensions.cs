using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides extension methods for working with <see cref="OrderRequestParameters"/>.
/// </summary>
public static class OrderRequestParametersExtensions
{
    /// <summary>
    /// Validates an <see cref="OrderRequestParameters"/> instance before order submission.
    /// </summary>
    /// <param name="requestParameters">The order request parameters to validate.</param>
    /// <returns>True when the parameters are valid; otherwise false (and the failure is logged/shown to the user).</returns>
    public static bool IsValid(this OrderRequestParameters requestParameters)
    {
        // The order type must be checked first because the later validation calls a method on it.
        if (requestParameters.OrderType == null)
        {
            Application.Instance.Notifications.ShowError(AllPluginResources.ORDER_ERROR_ORDER_TYPE_NOT_SPECIFIED);
            return false;
        }

        // This step may change bracket quantities on the request itself, so it runs before the
        // order type's own validation sees the parameters.
        if (!TradingPlatform.BusinessLayer.OrderRequestParametersExtensions.TryCorrectBracketsQuantity(requestParameters, out string bracketError))
        {
            // A failure with an empty message rejects the order silently, without a message box.
            if (!string.IsNullOrEmpty(bracketError))
                Application.Instance.Notifications.ShowError(bracketError);

            return false;
        }

        ValidateResult validateResult = requestParameters.OrderType.ValidateOrderRequestParameters(requestParameters);
        if (validateResult.State != ValidateState.Success)
        {
            Application.Instance.Notifications.ShowError(validateResult.Reason);
            // Only this failure is also written to the trading log; the earlier rejections are
            // only shown.
            Core.Instance.Loggers.Log(AllPluginResources.ORDER_ERROR_VALIDATING_ORDER + requestParameters.ToString() + ".  Reason: " + validateResult.Reason, LoggingLevel.Trading);

            return false;
        }

        return true;
    }
}
