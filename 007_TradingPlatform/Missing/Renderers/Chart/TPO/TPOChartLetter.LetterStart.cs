namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public partial class TPOChartLetter
    {
        /// <summary>The character code of the first letter (the renderer adds the profile's running letter index).</summary>
        public const int LetterStartASCII = 'A';
    }
}
