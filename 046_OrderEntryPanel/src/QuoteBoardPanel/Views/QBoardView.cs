/*
 * Plain data holders that describe one board for display: its Id, shown values, bars, header and
 * font.
 */
namespace QuoteBoardPanel.Views
{
    using System.Collections.Generic;
    using TradingPlatform.PresentationLayer.Plugins;

    internal class QBoardView
    {
        public System.Guid ID { get; set; }

        public List<SymbolPriceView> Values { get; set; }

        public BarView[] Bars { get; set; }

        public HeadInfo Head { get; set; }

        public FontView Font { get; set; }
    }

    /// <summary>
    /// Name, connection, range and text color are fixed by the constructor; only ViewRange and Font
    /// can change afterwards.
    /// </summary>
    internal class HeadInfo
    {
        public string SymbolName { get; private set; }

        public string ConnectionName { get; private set; }

        public string Range { get; private set; }

        public string TextColor { get; private set; }

        public string ViewRange { get; set; }

        public FontView Font { get; set; }

        public HeadInfo(string instName, string connectionName,
            string range, string hexTextColor, string viewRange, FontView font)
        {
            SymbolName = instName;
            ConnectionName = connectionName;
            Range = range;
            TextColor = hexTextColor;
            ViewRange = viewRange;
            Font = font;
        }
    }

    internal class BarView
    {
        public string TypeName { get; set; }

        public string BodyColorClass { get; set; }

        public Dictionary<string, double> Parameters { get; set; }

        /// <summary>
        /// Only the type name comes from the bar item; Parameters starts empty and BodyColorClass
        /// stays null until set.
        /// </summary>
        public BarView(Models.BarItem item)
        {
            TypeName = item.Name;
            Parameters = new Dictionary<string, double>();
        }
    }


    /// <summary>
    /// Setters are internal, so only this assembly fills these fields.
    /// </summary>
    internal class SymbolPriceView
    {
        public string Id { get; internal set; }

        public bool IsChecked { get; internal set; }

        public string Value { get; internal set; }

        public string BaseName { get; internal set; }

        public string BaseShortName { get; internal set; }

        public string ViewName { get; internal set; }

        public string TooltipName { get; internal set; }
    }

    /// <summary>
    /// Font values are kept as strings rather than parsed numbers.
    /// </summary>
    internal class FontView
    {
        public string Family { get; set; }

        public string Weight { get; set; }

        public string Size { get; set; }
    }
}
