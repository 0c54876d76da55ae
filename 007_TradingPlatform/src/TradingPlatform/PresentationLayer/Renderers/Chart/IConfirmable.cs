namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// ConfirmationText goes with IsConfirmationRequired.
    /// </summary>
    public interface IConfirmable
    {
        bool IsConfirmationRequired { get; }
        string ConfirmationText { get; }
    }
}
