/*
 * Extends the exporter column with a free-form Tag, a hidden flag and a display name;
 * FormattedVisualName returns Header whenever the assigned name is null or empty.
 */
using TradingPlatform.PresentationLayer.Exporting;

namespace ChartPanel.Export
{
    internal class AdvanceExporterColumn : ExporterColumn
    {
        public object Tag;
        public bool IsHidden;

        string formatedName;

        public string FormattedVisualName
        {
            get
            {
                if (string.IsNullOrEmpty(formatedName))
                {
                    return Header;
                }

                return formatedName;
            }
            set
            {
                formatedName = value;
            }
        }
    }
}
