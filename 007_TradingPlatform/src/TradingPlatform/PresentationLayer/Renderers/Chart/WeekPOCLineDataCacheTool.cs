/*
 * Keeps fifteen point-of-control items on one chart drawing and drives them together: seven for
 * the days of the current week, seven for the days of the previous week, and one spanning the
 * whole previous week. The constructor builds the items into AllItems in a fixed order and gives
 * them their defaults. ReloadData turns the tool's weekly Range into per-day time windows and
 * hands each item its own window. Settings, ThemeChanged, TickAsync, Dispose and the Field setter
 * each pass the tool-level call or value on to every item in AllItems.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Drawing tool that creates a new instance of <see cref="WeekPOCLineDataCache"/>
    /// </summary>
    public class WeekPOCLineDataCacheTool : POCLineDataCacheTool
    {
        /// <summary>
        /// Defines the DrawingType if current DrawingTool.
        /// </summary>
        public override TradingPlatform.BusinessLayer.Chart.DrawingType Type => TradingPlatform.BusinessLayer.Chart.DrawingType.WeekPOC;

        /// <summary>
        /// Specifies the volume level used to calculate POC
        /// </summary>
        public override TradingPlatform.BusinessLayer.VolumeAnalysisField Field { get => base.Field; set { base.Field = value; AllItems?.ForEach(a => a.Field = value); } }

        /// <summary>
        /// Specifies PrevWeekItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevWeekItem { get; protected set; }
        /// <summary>
        /// Specifies PrevMondayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevMondayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevTuesdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevTuesdayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevWednesdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevWednesdayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevThursdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevThursdayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevFridayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevFridayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevSaturdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevSaturdayItem { get; protected set; }
        /// <summary>
        /// Specifies PrevSundayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem PrevSundayItem { get; protected set; }

        /// <summary>
        /// Specifies CurrentMondayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentMondayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentTuesdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentTuesdayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentWednesdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentWednesdayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentThursdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentThursdayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentFridayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentFridayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentSaturdayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentSaturdayItem { get; protected set; }
        /// <summary>
        /// Specifies CurrentSundayItem.
        /// </summary>
        public WeekPOCLineDataCacheToolItem CurrentSundayItem { get; protected set; }

        /// <summary>
        /// Holds all available items
        /// </summary>
        public System.Collections.Generic.List<WeekPOCLineDataCacheToolItem> AllItems { get; private set; } = new System.Collections.Generic.List<WeekPOCLineDataCacheToolItem>();

        /// <summary>
        /// Specifies if show (hide) label and color.
        /// </summary>
        public bool DisplayLabelText {
            get => this.__DisplayLabelText;
            set => this.__DisplayLabelText = value;
        }
        /// <summary>
        /// All three display flags start true; the Settings getter publishes them as checkboxes and
        /// the Settings setter reads them back by the same names.
        /// </summary>
        private bool __DisplayLabelText = true;
        /// <summary>
        /// Specifies if show (hide) price.
        /// </summary>
        public bool DisplayPrice {
            get => this.__DisplayPrice;
            set => this.__DisplayPrice = value;
        }
        private bool __DisplayPrice = true;
        /// <summary>
        /// Specifies if show (hide) volume.
        /// </summary>
        public bool DisplayVolume {
            get => this.__DisplayVolume;
            set => this.__DisplayVolume = value;
        }
        private bool __DisplayVolume = true;

        /// <summary>
        /// Constructs a new instance of <see cref="WeekPOCLineDataCacheTool"/>
        /// </summary>
        public WeekPOCLineDataCacheTool() : base()
        {
            // ReloadData counts every day window from Range.From, so this weekly range decides
            // which seven days the current-week items cover and which seven the previous-week
            // items cover.
            this.Range.SetRange(TradingPlatform.BusinessLayer.Period.WEEK1, TradingPlatform.BusinessLayer.DateTimeRangeType.NextCalendarInterval);
            this.Width = 2;

            // The order of the Add calls fixes each item's index in AllItems, and the Settings
            // getter sorts by that index. Current Monday is index 0, so its group gets sort 100
            // and its settings 1000 and up. Weekday items start with their line shown.
            this.CurrentMondayItem = new WeekPOCLineDataCacheToolItem(g.qf.날너(), loc._(g.qf.날난(), null, g.qf.낭냰()), g.qf.날냣()) { ShowLine = true }; this.AllItems.Add(this.CurrentMondayItem);
            this.CurrentTuesdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날넎(), loc._(g.qf.날냤(), null, g.qf.낭냰()), g.qf.날냡()) { ShowLine = true }; this.AllItems.Add(this.CurrentTuesdayItem);
            this.CurrentWednesdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낙(), loc._(g.qf.날낗(), null, g.qf.낭냰()), g.qf.날냕()) { ShowLine = true }; this.AllItems.Add(this.CurrentWednesdayItem);
            this.CurrentThursdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날냀(), loc._(g.qf.날냞(), null, g.qf.낭냰()), g.qf.날냼()) { ShowLine = true }; this.AllItems.Add(this.CurrentThursdayItem);
            this.CurrentFridayItem = new WeekPOCLineDataCacheToolItem(g.qf.날넄(), loc._(g.qf.날냮(), null, g.qf.낭냰()), g.qf.날냴()) { ShowLine = true }; this.AllItems.Add(this.CurrentFridayItem);
            // Saturday and Sunday items on both weeks start with ShowLine false, so only the
            // weekdays draw a line until the user turns the weekend on.
            this.CurrentSaturdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날냖(), loc._(g.qf.날냄(), null, g.qf.낭냰()), g.qf.날냋()) { ShowLine = false }; this.AllItems.Add(this.CurrentSaturdayItem);
            this.CurrentSundayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낟(), loc._(g.qf.날냆(), null, g.qf.낭냰()), g.qf.날냘()) { ShowLine = false }; this.AllItems.Add(this.CurrentSundayItem);

            // Previous-week items all use the dashed style, which sets them apart from the solid
            // current-week lines. PrevWeekItem lands at index 7, so its settings start at 8000 and
            // the previous Monday through Sunday follow at 9000 through 15000.
            this.PrevWeekItem = new WeekPOCLineDataCacheToolItem(g.qf.날날(), loc._(g.qf.냮냋(), null, g.qf.낭냰()), g.qf.날남()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevWeekItem);
            this.PrevMondayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낺(), loc._(g.qf.날낚(), null, g.qf.낭냰()), g.qf.날냸()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevMondayItem);
            this.PrevTuesdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낸(), loc._(g.qf.날낦(), null, g.qf.낭냰()), g.qf.날낽()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevTuesdayItem);
            this.PrevWednesdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날냵(), loc._(g.qf.날냚(), null, g.qf.낭냰()), g.qf.날냇()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevWednesdayItem);
            this.PrevThursdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날넁(), loc._(g.qf.날넏(), null, g.qf.낭냰()), g.qf.날냧()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevThursdayItem);
            this.PrevFridayItem = new WeekPOCLineDataCacheToolItem(g.qf.날냪(), loc._(g.qf.날냟(), null, g.qf.낭냰()), g.qf.날넑()) { ShowLine = true, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevFridayItem);
            this.PrevSaturdayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낵(), loc._(g.qf.날났(), null, g.qf.낭냰()), g.qf.날낡()) { ShowLine = false, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevSaturdayItem);
            this.PrevSundayItem = new WeekPOCLineDataCacheToolItem(g.qf.날낲(), loc._(g.qf.날낕(), null, g.qf.낭냰()), g.qf.날낢()) { ShowLine = false, Style = TradingPlatform.BusinessLayer.LineStyle.Dash }; this.AllItems.Add(this.PrevSundayItem);

            this.AllowSecondaryPOCConfiguration = false;
            this.LineLabel = g.qf.날낶();

            // Colors are applied only after every item exists. ThemeChanged returns early while
            // PrevWeekItem is still null.
            this.ThemeChanged(true);
        }

        /// <summary>
        /// Forces recalculation of the created drawing
        /// </summary>
        /// <param name="sessionsContainer">Container onto which processing shall be performed</param>
        /// <param name="reload">If True then reloading process is running right now. Should return False in other cases.</param>
        /// <param name="forceReload">Force to update data</param>
        /// <param name="timeZone">Used timezone to reload data</param>
        public override void ReloadData(TradingPlatform.BusinessLayer.ISessionsContainer sessionsContainer, bool reload, bool forceReload, TradingPlatform.BusinessLayer.TimeZone timeZone)
        {
            // The base reload runs first. Then every item's pending task is aborted before the
            // symbol check, so even when the method returns early, no item is left running on the
            // previous request.
            base.ReloadData(sessionsContainer, reload, forceReload, timeZone);

            this.AllItems.ForEach(a => a.AbortTask());
            // With no symbol, or a symbol not in the Fine state, no item gets a new window.
            if (this.Symbol == null || this.Symbol.State != TradingPlatform.BusinessLayer.BusinessObjectState.Fine) return;

            var from = this.Range.From;
            // passedTime is the next UTC midnight after now. The offset is in ticks, is 0 without
            // a sessions container, and shifts the start of the week.
            var now = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            var passedTime = new System.DateTime(now.Year, now.Month, now.Day, 0, 0, 0, System.DateTimeKind.Utc).AddDays(1);
            var offset = sessionsContainer != null ? sessionsContainer.GetSessionOffset(timeZone, false, true) : 0;
            from = from.AddTicks(offset);
            // Only a negative offset can move the week forward by a day. Example: with an offset
            // of minus two hours and now at 23:00 UTC on day D, passedTime is D+1 00:00 and the
            // threshold is D 22:00. Since now is past it, from moves one day later. At 21:00 the
            // same day, from keeps only the two-hour shift.
            if (offset < 0 && now >= passedTime.AddTicks(offset))
            {
                from = from.AddDays(1);
            }

            // Current-week item k (Monday = 0) gets the half-open day window from+k to from+k+1.
            // All fifteen calls share the same Field, sessions container and forceReload flag.
            this.CurrentMondayItem.ReloadData(this.Symbol, from.AddDays(0), from.AddDays(1), this.Field, sessionsContainer, forceReload);
            this.CurrentTuesdayItem.ReloadData(this.Symbol, from.AddDays(1), from.AddDays(2), this.Field, sessionsContainer, forceReload);
            this.CurrentWednesdayItem.ReloadData(this.Symbol, from.AddDays(2), from.AddDays(3), this.Field, sessionsContainer, forceReload);
            this.CurrentThursdayItem.ReloadData(this.Symbol, from.AddDays(3), from.AddDays(4), this.Field, sessionsContainer, forceReload);
            this.CurrentFridayItem.ReloadData(this.Symbol, from.AddDays(4), from.AddDays(5), this.Field, sessionsContainer, forceReload);
            this.CurrentSaturdayItem.ReloadData(this.Symbol, from.AddDays(5), from.AddDays(6), this.Field, sessionsContainer, forceReload);
            this.CurrentSundayItem.ReloadData(this.Symbol, from.AddDays(6), from.AddDays(7), this.Field, sessionsContainer, forceReload);

            // PrevWeekItem spans all seven days before from, while each previous-day item covers
            // one of those days. The previous Sunday window ends exactly at from, where the
            // current Monday window begins, so the fourteen day windows tile two weeks with no gap
            // or overlap.
            this.PrevWeekItem.ReloadData(this.Symbol, from.AddDays(-7), from, this.Field, sessionsContainer, forceReload);
            this.PrevMondayItem.ReloadData(this.Symbol, from.AddDays(-7), from.AddDays(-6), this.Field, sessionsContainer, forceReload);
            this.PrevTuesdayItem.ReloadData(this.Symbol, from.AddDays(-6), from.AddDays(-5), this.Field, sessionsContainer, forceReload);
            this.PrevWednesdayItem.ReloadData(this.Symbol, from.AddDays(-5), from.AddDays(-4), this.Field, sessionsContainer, forceReload);
            this.PrevThursdayItem.ReloadData(this.Symbol, from.AddDays(-4), from.AddDays(-3), this.Field, sessionsContainer, forceReload);
            this.PrevFridayItem.ReloadData(this.Symbol, from.AddDays(-3), from.AddDays(-2), this.Field, sessionsContainer, forceReload);
            this.PrevSaturdayItem.ReloadData(this.Symbol, from.AddDays(-2), from.AddDays(-1), this.Field, sessionsContainer, forceReload);
            this.PrevSundayItem.ReloadData(this.Symbol, from.AddDays(-1), from.AddDays(0), this.Field, sessionsContainer, forceReload);
        }

        /// <summary>
        /// Called when <see cref="DrawingTool"/> is being disposed
        /// </summary>
        public override void Dispose()
        {
            // The base tool is disposed before the items. Items stay in AllItems after disposal.
            base.Dispose();

            foreach (var item in this.AllItems)
            {
                item.Dispose();
            }
        }

        /// <summary>
        /// Contains collection of controls that are available in settings window. Controlled by <see cref="Indicators.IndicatorPlugin"/> and <see cref="DrawingTools.DrawingTool"/>.
        /// Contains all custom settings between reloads of plugin.
        /// </summary>
        public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> Settings {
            get {
                // Each read builds a fresh list from the base settings plus every item's settings.
                // Item i gets a new separator group with sort (i+1)*100 and each of its settings
                // gets (i+1)*1000 + j. For example, PrevWeekItem at i = 7 gets group 800 and
                // settings 8000, 8001 and so on. Items stay apart in the order as long as each has
                // fewer than 1000 settings.
                var settings = base.Settings;
                TradingPlatform.BusinessLayer.SettingItemSeparatorGroup lastSeparatorGroup = null;
                for (var i = 0; i < this.AllItems.Count; i++)
                {
                    // The group's caption is the item's Text, so each day's settings appear under
                    // that day's name.
                    var separatorGroup = new TradingPlatform.BusinessLayer.SettingItemSeparatorGroup(this.AllItems[i].Text, (i + 1) * 100);

                    var itemSettings = this.AllItems[i].Settings;
                    for (var j = 0; j < itemSettings.Count; j++)
                    {
                        itemSettings[j].SortIndex = ((i + 1) * 1000) + j;
                        itemSettings[j].SeparatorGroup = separatorGroup;
                    }
                    settings.AddRange(itemSettings);
                }

                // Two settings are hidden by name rather than removed, so they stay in the list
                // the setter later receives. The group of the first one becomes the home of the
                // three display checkboxes. If that setting is absent, lastSeparatorGroup stays
                // null and the checkboxes get no group.
                var option = settings.GetItemByName(g.qf.낣냙());
                if (option != null)
                {
                    option.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Invisible;
                    lastSeparatorGroup = option.SeparatorGroup;
                }
                var option2 = settings.GetItemByName(g.qf.낙넏());
                if (option2 != null)
                {
                    option2.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Invisible;
                }
                // The three checkboxes take sort indexes 100, 120 and 130 under their names. The
                // Settings setter looks up those same names, so they must match.
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.날낾(), this.DisplayLabelText, 100) { Text = loc._(g.qf.날낓(), null, g.qf.낭냰()), SeparatorGroup = lastSeparatorGroup });
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.날낻(), this.DisplayPrice, 120) { Text = loc._(g.qf.날냐(), null, g.qf.낭냰()), SeparatorGroup = lastSeparatorGroup });
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.날냝(), this.DisplayVolume, 130) { Text = loc._(g.qf.날냜(), null, g.qf.낭냰()), SeparatorGroup = lastSeparatorGroup });

                return settings;
            }
            set {
                // The base setter runs first. Each display flag changes only when its name is
                // present in the incoming list, so a missing entry keeps the current value. A
                // present entry whose value is not a bool makes the cast throw.
                base.Settings = value;
                if (value.TryGetItemByName(g.qf.날낾(), out var displayLabelText))
                {
                    this.DisplayLabelText = (bool)displayLabelText.Value;
                }
                if (value.TryGetItemByName(g.qf.날낻(), out var displayPrice))
                {
                    this.DisplayPrice = (bool)displayPrice.Value;
                }
                if (value.TryGetItemByName(g.qf.날냝(), out var displayVolume))
                {
                    this.DisplayVolume = (bool)displayVolume.Value;
                }

                // Every item receives the whole incoming list, not a slice of it.
                foreach (var item in this.AllItems)
                {
                    item.Settings = value;
                }
            }
        }

        /// <summary>
        /// Applies the colors of the selected theme to the items
        /// </summary>
        public override void ThemeChanged(bool applyToTable = true)
        {
            // The early return covers a call made before the constructor has created the items.
            // Items of the same weekday in both weeks get the same color, and only the dash style
            // tells them apart.
            base.ThemeChanged(applyToTable);

            if (this.PrevWeekItem == null) return;

            // The whole-previous-week line takes the theme's warning color so it stands apart from
            // the per-day lines. Every theme change overwrites any color the items held.
            this.PrevWeekItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor;
            this.PrevMondayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link1Color;
            this.PrevTuesdayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link2Color;
            this.PrevWednesdayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link3Color;
            // Thursday, Saturday and Sunday use fixed colors that do not follow the selected
            // theme.
            this.PrevThursdayItem.Color = System.Drawing.Color.Orange;
            this.PrevFridayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link5Color;
            this.PrevSaturdayItem.Color = System.Drawing.Color.FromArgb(130, 119, 23);
            this.PrevSundayItem.Color = System.Drawing.Color.FromArgb(36, 218, 218);

            this.CurrentMondayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link1Color;
            this.CurrentTuesdayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link2Color;
            this.CurrentWednesdayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link3Color;
            this.CurrentThursdayItem.Color = System.Drawing.Color.Orange;
            this.CurrentFridayItem.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Link5Color;
            this.CurrentSaturdayItem.Color = System.Drawing.Color.FromArgb(130, 119, 23);
            this.CurrentSundayItem.Color = System.Drawing.Color.FromArgb(36, 218, 218);
        }

        /// <summary>
        /// Called on each event or data changes
        /// </summary>
        public override void TickAsync()
        {
            // Each tick goes to the base first, then to every item in AllItems order.
            base.TickAsync();
            this.AllItems?.ForEach(a => a.TickAsync());
        }
    }
}
