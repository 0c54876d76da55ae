using System.Drawing;

namespace TradingPlatform.BusinessLayer.Utils
{
    /// <summary>
    /// A Fibonacci level that also carries an extension: a second level (ExtensionLevel, e.g. 161.8) drawn as a box from
    /// this level's price to the extension's price, with its own label and colours; ShowBaseLevel hides the base level.
    /// </summary>
    public class IxvevioFibonacciLevelOptions : FibonacciLevelOptions
    {
        public bool ShowExtension { get; set; }
        public bool ShowExtensionLine { get; set; }
        public double ExtensionLevel { get; set; }
        public string ExtensionLabel { get; set; }
        public string BaseLevelText { get; set; }
        public bool ShowBaseLevel { get; set; } = true;
        public Color ExtensionBorderColor { get; set; }
        public Color ExtensionBackColor { get; set; }

        public IxvevioFibonacciLevelOptions()
        { }

        public IxvevioFibonacciLevelOptions(double level)
            : base(level)
        { }

        /// <summary>A copy with the extension's settings too (the levels setting hands out copies).</summary>
        public override FibonacciLevelOptions Clone()
        {
            var copy = new IxvevioFibonacciLevelOptions(this.Level)
            {
                ShowExtension = this.ShowExtension, ShowExtensionLine = this.ShowExtensionLine, ExtensionLevel = this.ExtensionLevel,
                ExtensionLabel = this.ExtensionLabel, BaseLevelText = this.BaseLevelText, ShowBaseLevel = this.ShowBaseLevel,
                ExtensionBorderColor = this.ExtensionBorderColor, ExtensionBackColor = this.ExtensionBackColor,
            };
            var b = base.Clone();
            copy.IsEnabled = b.IsEnabled; copy.UseCustom = b.UseCustom; copy.Line = b.Line; copy.CaptionFont = b.CaptionFont;
            copy.CaptionFontColor = b.CaptionFontColor; copy.WithLeftRightRays = b.WithLeftRightRays;
            return copy;
        }
    }
}
