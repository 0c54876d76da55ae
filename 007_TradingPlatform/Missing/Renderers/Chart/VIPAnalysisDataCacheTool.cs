// Chart centre: the VIP analysis drawing, absent from the repository; written from its callers (the tool
// factory, VipAnalysisChartCommand, 046's VIP analysis panel and volume-analysis bar), on its sibling the week POC line:
// the POC lines of this and last week and of their days, and as additional ranges those of this and last month. The
// panel shows it or hides it as a whole (Visible), switches lines on and off and reloads; the weekend days and the
// months are additional ranges whose rows the panel lists only while they are switched on (Hidden).
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class VIPAnalysisDataCacheTool : WeekPOCLineDataCacheTool
    {
        private const string SHOW_WEEKEND_RANGES = "ShowWeekendRanges";
        private const string SHOW_MONTH_RANGES = "ShowMonthRanges";

        public override DrawingType Type => DrawingType.VIPAnalysis;

        /// <summary>The POC line of the calendar month holding now.</summary>
        public WeekPOCLineDataCacheToolItem CurrentMonthItem { get; }

        /// <summary>The POC line of the month before.</summary>
        public WeekPOCLineDataCacheToolItem PrevMonthItem { get; }

        /// <summary>The Saturday and Sunday lines of both weeks are offered (listed and loaded).</summary>
        public bool ShowWeekendRanges { get; set; }

        /// <summary>The two month lines are offered (listed and loaded).</summary>
        public bool ShowMonthRanges { get; set; } = true;

        /// <summary>The analysis is shown; a hidden one draws nothing and loads nothing.</summary>
        public bool Visible
        {
            get => !this.IsHidden;
            set => this.IsHidden = !value;
        }

        public VIPAnalysisDataCacheTool()
        {
            this.CurrentMonthItem = new WeekPOCLineDataCacheToolItem("VIPCurrentMonth", loc._("Current month"), "CM") { ShowLine = true, Width = 2 };
            this.AllItems.Add(this.CurrentMonthItem);
            this.PrevMonthItem = new WeekPOCLineDataCacheToolItem("VIPPrevMonth", loc._("Previous month"), "PM") { ShowLine = true, Width = 2, Style = LineStyle.Dash };
            this.AllItems.Add(this.PrevMonthItem);

            this.ThemeChanged(true);
            this.UpdateAdditionalRangesVisibility();
        }

        /// <summary>Marks the additional ranges that are switched off as hidden (their rows and settings are not shown,
        /// they are not loaded nor drawn).</summary>
        public void UpdateAdditionalRangesVisibility()
        {
            foreach (var item in new[] { this.CurrentSaturdayItem, this.CurrentSundayItem, this.PrevSaturdayItem, this.PrevSundayItem })
            {
                if (item != null)
                    item.Hidden = !this.ShowWeekendRanges;
            }

            if (this.CurrentMonthItem != null)
                this.CurrentMonthItem.Hidden = !this.ShowMonthRanges;
            if (this.PrevMonthItem != null)
                this.PrevMonthItem.Hidden = !this.ShowMonthRanges;
        }

        public override void ReloadData(ISessionsContainer sessionsContainer, bool reload, bool forceReload, TradingPlatform.BusinessLayer.TimeZone timeZone)
        {
            if (!this.Visible)
            {
                this.AllItems.ForEach(a => a.AbortTask());
                return;
            }

            this.UpdateAdditionalRangesVisibility();
            base.ReloadData(sessionsContainer, reload, forceReload, timeZone);

            // the week's lines that are hidden or switched off are not kept loading
            foreach (var item in this.AllItems)
            {
                if (item.Hidden || !item.ShowLine)
                    item.AbortTask();
            }

            if (this.Symbol == null || this.Symbol.State != BusinessObjectState.Fine)
                return;

            // the months start where their trading day starts, as the week's days do
            var offset = sessionsContainer != null ? sessionsContainer.GetSessionOffset(timeZone, false, true) : 0;
            var currentMonth = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Current).From.AddTicks(offset);
            var prevMonth = new DateTimeRange(Period.MONTH1, Period.MONTH1).From.AddTicks(offset);

            this.ReloadItem(this.CurrentMonthItem, currentMonth, currentMonth.AddMonths(1), sessionsContainer, forceReload);
            this.ReloadItem(this.PrevMonthItem, prevMonth, currentMonth, sessionsContainer, forceReload);
        }

        private void ReloadItem(WeekPOCLineDataCacheToolItem item, DateTime from, DateTime to, ISessionsContainer sessionsContainer, bool forceReload)
        {
            item.AbortTask();
            if (item.Hidden || !item.ShowLine)
                return;
            item.ReloadData(this.Symbol, from, to, this.Field, sessionsContainer, forceReload);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                this.UpdateAdditionalRangesVisibility();
                var settings = base.Settings;
                settings.Add(new SettingItemBoolean(SHOW_WEEKEND_RANGES, this.ShowWeekendRanges, 140) { Text = loc._("Show weekend ranges"), ValueChangingBehavior = SettingItemValueChangingBehavior.AllSettings });
                settings.Add(new SettingItemBoolean(SHOW_MONTH_RANGES, this.ShowMonthRanges, 150) { Text = loc._("Show month ranges"), ValueChangingBehavior = SettingItemValueChangingBehavior.AllSettings });
                return settings;
            }
            set
            {
                base.Settings = value;
                if (value.TryGetItemByName(SHOW_WEEKEND_RANGES, out var weekend))
                    this.ShowWeekendRanges = (bool)weekend.Value;
                if (value.TryGetItemByName(SHOW_MONTH_RANGES, out var months))
                    this.ShowMonthRanges = (bool)months.Value;
                this.UpdateAdditionalRangesVisibility();
            }
        }

        public override void ThemeChanged(bool applyToTable = true)
        {
            base.ThemeChanged(applyToTable);

            // called by the base constructors before the month lines exist
            if (this.CurrentMonthItem == null)
                return;

            this.CurrentMonthItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor;
            this.PrevMonthItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link4Color;
        }
    }
}
