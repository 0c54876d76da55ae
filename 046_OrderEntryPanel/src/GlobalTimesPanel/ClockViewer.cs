/*
 * Keeps one flattened, string-based snapshot (ClockView) for each clock Id and reports additions,
 * replacements and removals through events. GetPanelInstance turns a Clock into that snapshot:
 * fonts become family, weight and whole-number size; colors become CSS rgba strings; the current
 * time is formatted as text. A clock must be created before it can be updated, and calls for an Id
 * in the wrong state are ignored without raising an event.
 */
using TradingPlatform.BusinessLayer;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;

namespace GlobalTimesPanel
{
    /// <summary>
    /// Text styling for one part of a clock, stored as plain strings and a number instead of
    /// drawing types.
    /// </summary>
    [Obfuscation(Exclude = true)]
    internal class TextSetting
    {
        public string FontFamily { get; set; }
        public string FontWeight { get; set; }
        /// <summary>
        /// Font size rounded to a whole number.
        /// </summary>
        public int FontSize { get; set; }
        public string Alignment { get; set; }
        /// <summary>
        /// A CSS rgba string, for example "rgba(255,0,0,1)" for opaque red.
        /// </summary>
        public string Color { get; set; }

        public TextSetting() { }
    }

    [Obfuscation(Exclude = true)]
    internal class ClockView
    {
        public string Id { get; set; }

        public string Type { get; set; }

        public string Timezone { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// The time as text, formatted when the snapshot is built and not refreshed after that.
        /// </summary>
        public string TimeValue { get; set; }
        public string TimeFormat { get; set; }
        public TextSetting Label { get; set; }
        public TextSetting Value { get; set; }
        public int RowIndex { get; set; }
        public ClockView()
        {

        }
    }

    /// <summary>
    /// Manages clock tables and their view
    /// </summary>
    class ClockViewer
    {
        /// <summary>
        /// Keyed by clock Id; each view carries the same Id as its clock, so the key and view.Id
        /// always match.
        /// </summary>
        private readonly Dictionary<string, ClockView> viewPanels;

        /// <summary>
        /// Add view clock row
        /// </summary>
        internal event Action<ClockView> OnAdded;
        /// <summary>
        /// Remove view clock row
        /// </summary>
        internal event Action<string> OnRemoved;
        /// <summary>
        /// Update view clock row
        /// </summary>
        internal event Action<ClockView> OnUpdated;

        public ClockViewer()
        {
            this.viewPanels = new Dictionary<string, ClockView>();
        }

        /// <summary>
        /// Create view clock row by clock
        /// </summary>
        /// <param name="clock">Clock</param>
        internal void CreateViewPanel(Clock clock)
        {
            // A second create for the same Id is ignored and raises no OnAdded.
            if (this.viewPanels.ContainsKey(clock.Id))
                return;

            var view = this.GetPanelInstance(clock);
            this.viewPanels.Add(view.Id, view);

            this.OnAdded?.Invoke(view);
        }

        /// <summary>
        /// Update view clock row
        /// </summary>
        /// <param name="clock">Clock</param>
        internal void UpdateViewPanel(Clock clock)
        {
            // An unknown Id is ignored. A known one gets a new snapshot that replaces the old one
            // instead of being edited in place.
            if (!this.viewPanels.TryGetValue(clock.Id, out _))
                return;

            var view = this.GetPanelInstance(clock);
            this.viewPanels[view.Id] = view;

            this.OnUpdated?.Invoke(view);
        }

        /// <summary>
        /// Remove view clock row
        /// </summary>
        /// <param name="id">identifier clock</param>
        internal void RemoveViewPanel(string id)
        {
            if (!this.viewPanels.ContainsKey(id))
                return;

            // Remove returns true only when it deleted the entry, so OnRemoved fires once for each
            // removal.
            if (this.viewPanels.Remove(id))
                this.OnRemoved?.Invoke(id);
        }


        /// <summary>
        /// Timezone is filled from TimeZoneInfo.ToString, which gives the display name. FontWeight
        /// is "normal" for regular fonts and otherwise the flag names, such as "Bold, Italic".
        /// Convert.ToInt32 rounds half to even, so 10.5 becomes 10 and 11.5 becomes 12.
        /// </summary>
        private ClockView GetPanelInstance(Clock clock)
        {
            var view = new ClockView()
            {
                Id = clock.Id,
                Type = clock.Type.ToString(),
                Timezone = clock.TimeZoneInfo.ToString(),
                Name = clock.Name,
                TimeFormat = clock.TimeFormat.ToString(),
                Label = new TextSetting()
                {
                    FontFamily = clock.LabelFont.Name,
                    FontWeight = clock.LabelFont.Style == System.Drawing.FontStyle.Regular ? "normal" : clock.LabelFont.Style.ToString(),
                    FontSize = Convert.ToInt32(clock.LabelFont.Size),
                    Alignment = clock.LabelAlignment.ToString(),
                    Color = clock.LabelColor.ColorToRGBAForCSS()
                },
                Value = new TextSetting()
                {
                    FontFamily = clock.ValueFont.Name,
                    FontWeight = clock.ValueFont.Style == System.Drawing.FontStyle.Regular ? "normal" : clock.ValueFont.Style.ToString(),
                    FontSize = Convert.ToInt32(clock.ValueFont.Size),
                    Alignment = clock.ValueAlignment.ToString(),
                    Color = clock.ValueColor.ColorToRGBAForCSS(),
                },
                RowIndex = clock.RowIndex
            };
            // The 24-hour form uses the current culture's time separator. The 12-hour form uses
            // the invariant culture, so 14:05:09 always becomes "02:05:09 PM".
            if (clock.TimeFormat == TimeFormat.Hour24)
            {
                view.TimeValue = clock.DataTime.ToString("HH:mm:ss");
            }
            else
            {
                view.TimeValue = clock.DataTime.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture);
            }

            return view;
        }
    }
}
