using System.Windows;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFCreator
{
    /// <summary>Represents WPF's SystemParameters class as INativeSystemParameters.</summary>
    public sealed class WindowsSystemParameters : INativeSystemParameters
    {
        #region Properties

        /// <summary>Gets a Boolean value that specifies whether the functions of the right and left mouse buttons have been reversed.</summary>
        public bool SwapButtons => SystemParameters.SwapButtons;

        #endregion
    }
}
