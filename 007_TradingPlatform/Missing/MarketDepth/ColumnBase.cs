// The ladder column base the market-depth columns, the header (src/_/_.2.cs), the grid (LadderViewRendererGrid.cs), the
// totals row and the market-depth control name; absent from the repository (h/mdcontrol, written from those callers).
namespace 냤
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

    /// <summary>
    /// A ladder column: its place in the display order (<see cref="낒낻넊"/>), its share of the control's width
    /// (<see cref="낒낻낫"/>, a fraction), whether it keeps its pixel width (<see cref="낒낻낖"/>) or can be resized from
    /// its right edge (<see cref="낒낻냾"/>), its header (text, font, format, "header like total") and its total with
    /// the two filter colourings (at or above a value, below a value).
    /// </summary>
    internal abstract class 냤냼 : 넎.넎냳
    {
        /// <summary>How far from a column's right edge (px) the pointer grabs it for resizing.</summary>
        private const int ResizeGrip = 3;

        protected readonly IModifierKeys modifierKeys;

        private event Action<너.너낚> resizing;

        private bool useHeaderLikeTotal;

        private Color totalFilterForeColor = Color.White;
        private Color totalFilterBackColor = Color.FromArgb(40, 140, 80);
        private Color totalFilterLessForeColor = Color.White;
        private Color totalFilterLessBackColor = Color.FromArgb(170, 50, 50);

        protected 냤냼(ScalperGeneralSettings generalSettings, Level2ModelBase model, IModifierKeys modifierKeys)
            : base(generalSettings, model)
        {
            this.modifierKeys = modifierKeys;
            낒낻냾 = true;
            AllowManageVisibility = true;
            EnabledTotal = true;
            IsSupportedUseHeaderLikeTotal = true;
            UpdateTotalBrushes();
        }

        /// <summary>The column's id in saved settings and column lists.</summary>
        public abstract string ColumnId { get; }

        /// <summary>Place in the display order (the control sorts its columns by it).</summary>
        public int 낒낻넊 { get; set; }

        /// <summary>Share of the control's width, a fraction of 1.</summary>
        public double 낒낻낫 { get; set; }

        /// <summary>The column keeps its current pixel width whatever its share says (the centre divider).</summary>
        public bool 낒낻낖 { get; set; }

        /// <summary>The column can be resized by dragging its right edge in the header.</summary>
        public bool 낒낻냾 { get; set; }

        /// <summary>Resizing is switched off for a while (e.g. while the column is dragged).</summary>
        public bool ResizeTempDisabled { get; set; }

        /// <summary>The column is offered in the header's column menu.</summary>
        public bool AllowManageVisibility { get; set; }

        /// <summary>The column is never offered in the header's column menu.</summary>
        public bool Hidden { get; set; }

        public virtual bool IsSeparator => false;

        public virtual bool IsLoading => false;

        /// <summary>The header text the column localizes to; a custom header text, when set, replaces it.</summary>
        public string DefaultHeaderText { get; set; }

        public string CustomHeaderText { get; set; }

        public virtual string HeaderText => string.IsNullOrEmpty(CustomHeaderText) ? DefaultHeaderText : CustomHeaderText;

        public Font HeaderFont { get; set; }

        public StringFormat HeaderStringFormat { get; set; } = new StringFormat
        {
            Alignment = StringAlignment.Center,
            LineAlignment = StringAlignment.Center,
            Trimming = StringTrimming.EllipsisCharacter,
            FormatFlags = StringFormatFlags.NoWrap
        };

        /// <summary>Whether the column can show its total in its header.</summary>
        public bool IsSupportedUseHeaderLikeTotal { get; set; }

        /// <summary>The header shows the column's total instead of its title.</summary>
        public bool UseHeaderLikeTotal
        {
            get => IsSupportedUseHeaderLikeTotal && useHeaderLikeTotal;
            set => useHeaderLikeTotal = value;
        }

        public bool EnabledTotal { get; set; }

        public virtual string TotalText => string.Empty;

        public virtual double TotalValue => double.NaN;

        /// <summary>The total's text format (null: the painter's own).</summary>
        public StringFormat TotalAlignment { get; set; }

        public bool UseTotalFilter { get; set; }

        public double TotalFilterValue { get; set; }

        public bool UseTotalFilterLess { get; set; }

        public double TotalFilterLessValue { get; set; }

        /// <summary>Text brush of a total at or above <see cref="TotalFilterValue"/>.</summary>
        public Brush 낒낻냺 { get; private set; }

        /// <summary>Background brush of a total at or above <see cref="TotalFilterValue"/>.</summary>
        public Brush 낒낻넆 { get; private set; }

        /// <summary>Text brush of a total below <see cref="TotalFilterLessValue"/>.</summary>
        public Brush 낒낻냹 { get; private set; }

        /// <summary>Background brush of a total below <see cref="TotalFilterLessValue"/>.</summary>
        public Brush 낒낻냫 { get; private set; }

        /// <summary>Subscribes to the column's resize requests.</summary>
        public void 낿(Action<너.너낚> handler) => resizing += handler;

        /// <summary>Asks for the column to be resized (the header while its right edge is dragged).</summary>
        public void 낿(너.너낚 args) => resizing?.Invoke(args);

        /// <summary>Whether x lies on the column's right edge (where a drag resizes it).</summary>
        public bool 냎(int x) => Visible && !Rectangle.IsEmpty && Math.Abs(x - Rectangle.Right) <= ResizeGrip;

        /// <summary>The header cell was double-clicked (columns with an action override it).</summary>
        public virtual void 너()
        {
        }

        /// <summary>The column's own items of the header's context menu (none by default).</summary>
        public virtual IEnumerable<NativeMenuItem> 냭() => null;

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            BackColor = Application.Instance?.Themes?.SelectedTheme?.PrimaryBackColor ?? Color.Black;
            ForeColor = Application.Instance?.Themes?.SelectedTheme?.PrimaryTextColor ?? Color.White;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                settings.Add(new SettingItemBoolean(nameof(Visible), Visible) { SortIndex = 0 });
                settings.Add(new SettingItemDouble(nameof(낒낻낫), 낒낻낫) { SortIndex = 1, VisibilityMode = VisibilityMode.HiddenInGUI });
                settings.Add(new SettingItemInteger(nameof(낒낻넊), 낒낻넊) { SortIndex = 2, VisibilityMode = VisibilityMode.HiddenInGUI });
                settings.Add(new SettingItemString(nameof(CustomHeaderText), CustomHeaderText ?? string.Empty) { SortIndex = 3 });
                settings.Add(new SettingItemBoolean(nameof(EnabledTotal), EnabledTotal) { SortIndex = 4 });
                settings.Add(new SettingItemBoolean(nameof(UseHeaderLikeTotal), useHeaderLikeTotal) { SortIndex = 5 });
                settings.Add(new SettingItemBoolean(nameof(UseTotalFilter), UseTotalFilter) { SortIndex = 6 });
                settings.Add(new SettingItemDouble(nameof(TotalFilterValue), TotalFilterValue) { SortIndex = 7 });
                settings.Add(new SettingItemBoolean(nameof(UseTotalFilterLess), UseTotalFilterLess) { SortIndex = 8 });
                settings.Add(new SettingItemDouble(nameof(TotalFilterLessValue), TotalFilterLessValue) { SortIndex = 9 });
                return settings;
            }
            set
            {
                base.Settings = value;
                var holder = new SettingsHolder(value);
                if (holder.TryGetValue(nameof(Visible), out var item))
                    Visible = (bool)item.Value;
                if (holder.TryGetValue(nameof(낒낻낫), out item))
                    낒낻낫 = Convert.ToDouble(item.Value);
                if (holder.TryGetValue(nameof(낒낻넊), out item))
                    낒낻넊 = Convert.ToInt32(item.Value);
                if (holder.TryGetValue(nameof(CustomHeaderText), out item))
                    CustomHeaderText = item.Value as string;
                if (holder.TryGetValue(nameof(EnabledTotal), out item))
                    EnabledTotal = (bool)item.Value;
                if (holder.TryGetValue(nameof(UseHeaderLikeTotal), out item))
                    useHeaderLikeTotal = (bool)item.Value;
                if (holder.TryGetValue(nameof(UseTotalFilter), out item))
                    UseTotalFilter = (bool)item.Value;
                if (holder.TryGetValue(nameof(TotalFilterValue), out item))
                    TotalFilterValue = Convert.ToDouble(item.Value);
                if (holder.TryGetValue(nameof(UseTotalFilterLess), out item))
                    UseTotalFilterLess = (bool)item.Value;
                if (holder.TryGetValue(nameof(TotalFilterLessValue), out item))
                    TotalFilterLessValue = Convert.ToDouble(item.Value);
            }
        }

        private void UpdateTotalBrushes()
        {
            낒낻냺 = new SolidBrush(totalFilterForeColor);
            낒낻넆 = new SolidBrush(totalFilterBackColor);
            낒낻냹 = new SolidBrush(totalFilterLessForeColor);
            낒낻냫 = new SolidBrush(totalFilterLessBackColor);
        }
    }
}
