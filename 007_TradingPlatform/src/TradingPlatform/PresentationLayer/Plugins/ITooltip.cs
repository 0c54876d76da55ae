namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to tooltip of the control.
    /// </summary>
    public interface ITooltip
    {
        /// <summary>
        /// Tooltip text of the control.
        /// </summary>
        string ToolTip { get; set; }
    }
}
