/*
 * Describes one clock shown in the panel, holding its time zone, the time currently displayed, its
 * row and sort position, and the fonts, colors and alignment of its label and value; Clone
 * produces a separate copy of it.
 */
namespace GlobalTimesPanel
{
    using System;
    using System.Reflection;
    using static System.TimeZoneInfo;
    using System.Drawing;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    [Obfuscation(Exclude = true)]
    sealed partial class Clock : IVisualPriority, ICloneable
    {
        bool IVisualPriority.Visible { get; set; }

        public int RowIndex { get; set; }
        public int SortIndex { get; set; }
        public string Id { get; private set; }
        public string Name { get; set; }
        public ClockStyleType Type { get; set; }
        public TimeZoneInfo TimeZoneInfo { get; set; }
        public Font LabelFont { get; set; }
        public NativeAlignment LabelAlignment { get; set; }
        public Color LabelColor { get; set; }
        public Font ValueFont { get; set; }
        public NativeAlignment ValueAlignment { get; set; }
        public Color ValueColor { get; set; }
        /// <summary>
        /// The manager sets this on each timer tick by converting the current UTC time into
        /// TimeZoneInfo.
        /// </summary>
        public DateTime DataTime { get; set; }
        public TimeFormat TimeFormat { get; set; }

        public object Clone()
        {
            // The copy gets its own Name string and fonts, and a TimeZoneInfo looked up again from
            // the system by Id. A zone id that this machine does not have throws here, and a null
            // Name, font or zone also throws.
            return new Clock
            {
                Name = (string)Name.Clone(),
                SortIndex = SortIndex,
                RowIndex = RowIndex,
                LabelColor = LabelColor,
                ValueColor = ValueColor,
                LabelFont = (Font)LabelFont.Clone(),
                ValueFont = (Font)ValueFont.Clone(),
                LabelAlignment = LabelAlignment,
                ValueAlignment = ValueAlignment,
                TimeFormat = TimeFormat,
                TimeZoneInfo = FindSystemTimeZoneById(TimeZoneInfo.Id),
                Type = Type,
                DataTime = DataTime
            };
        }
    }
}
