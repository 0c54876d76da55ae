namespace StatMatrixPanel.Views
{
    /// <summary>
    /// Cell style contains data suitable for applying css rules according to cell value meaning.
    /// </summary>
    internal sealed class CellStyle
    {
        public string BackColor { get; set; }
        public string FontFamily { get; set; }
        public string FontSize { get; set; }
        public string FontWeight { get; set; }
        public string TextColor { get; set; }
    }
}
