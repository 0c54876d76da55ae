/*
 * Per-cell state for an editing or button cell: the control type, glyph, colors and histogram
 * settings, the command with its parameter, and hit-test rectangles keyed by zone. GetZone maps a
 * point to the zone whose rectangle holds it. GetSettingItem resolves the setting item from a
 * supplier function, falling back to a fixed value.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Input;

using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableEditingInfo : BindableEntity, ICommandBindableEntity
    {
        /// <summary>
        /// ZONE_UNKNOWN equals the -1 that GetZone returns when no rectangle contains the point or
        /// no zones are set.
        /// </summary>
        public const int ZONE_UNKNOWN = -1;
        public const int ZONE_LINK = 0;
        public const int ZONE_TEXT = 1;
        private TradingPlatform.BusinessLayer.SettingItem _settings;

        /// <summary>
        /// The getter is private, so outside code reads this value only through GetSettingItem,
        /// where SettingItemFunc takes precedence.
        /// </summary>
        public TradingPlatform.BusinessLayer.SettingItem Settings
        {
            private get { return _settings; }
            set { _settings = value; }
        }

        public Func<BusinessLayer.SettingItem> SettingItemFunc { get; set; }

        public int ActiveZone = ZONE_UNKNOWN;
        public bool IsDrawControl = true;

        public bool OnlyImageForButton;

        public ControlType ControlType;

        public bool IsDisabled;

        public TableHistogramItemInfo TableHistogramItemInfo { get => tableHistogramItemInfo; set => tableHistogramItemInfo = value; }
        TableEditingInfoButtonColor buttonColor;

        /// <summary>
        /// This is created eagerly, so TableHistogramItemInfo is non-null until it is replaced, and
        /// its constructor reads the current theme.
        /// </summary>
        TableHistogramItemInfo tableHistogramItemInfo = new TableHistogramItemInfo();
        string buttonGlyph;

        [Bindable("glyph")]
        public string ButtonGlyph
        {
            get { return buttonGlyph; }
            set
            {
                // Goes through the base SetValue, unlike plain properties such as CommandParameter
                // and ButtonColor.
                SetValue(ref buttonGlyph, value);
            }
        }

        public TableEditingInfoButtonColor ButtonColor { get => buttonColor; set => buttonColor = value; }

        public Dictionary<int, Rectangle> CellZones;

        public TableItemStyle CustomGlyphButtonStyle;

        ICommand command;

        [Bindable("command")]
        public ICommand Command
        {
            get { return command; }
            set
            {
                SetValue(ref command, value);
            }
        }

        object commandParameter;

        public object CommandParameter
        {
            get => commandParameter;
            set => commandParameter = value;
        }

        public int GetZone(Point p)
        {
            if (CellZones == null)
                return -1;

            // Returns the first key in dictionary enumeration order whose rectangle contains p, so
            // overlapping rectangles resolve by that order.
            foreach (var zone in CellZones.Keys)
            {
                if (CellZones[zone].Contains(p))
                    return zone;
            }

            return -1;
        }

        public BusinessLayer.SettingItem GetSettingItem()
        {
            // A supplier that returns null also falls back to Settings.
            return SettingItemFunc?.Invoke() ?? Settings;
        }
    }
}
