namespace GlobalTimesPanel
{
    using System;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;

    // The clock's constructors (absent from the panel's sources): a new clock has its own id and shows the local
    // time digitally in 24-hour form, with the label above the value.
    partial class Clock
    {
        public Clock()
            : this(ClockStyleType.Digital, TimeFormat.Hour24)
        {
        }

        public Clock(ClockStyleType type, TimeFormat timeFormat)
        {
            this.Id = Guid.NewGuid().ToString("N");
            this.Name = TimeZoneInfo.Local.StandardName;
            this.Type = type;
            this.TimeFormat = timeFormat;
            this.TimeZoneInfo = TimeZoneInfo.Local;
            this.LabelFont = new Font(FontFamily.GenericSansSerif, 12f, FontStyle.Regular, GraphicsUnit.Pixel);
            this.ValueFont = new Font(FontFamily.GenericSansSerif, 18f, FontStyle.Regular, GraphicsUnit.Pixel);
            this.LabelAlignment = NativeAlignment.Center;
            this.ValueAlignment = NativeAlignment.Center;
            this.LabelColor = Color.Gray;
            this.ValueColor = Color.White;
            this.DataTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, this.TimeZoneInfo);
        }
    }
}
