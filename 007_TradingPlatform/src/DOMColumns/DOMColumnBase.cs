/*
 * Provides the shared base for ladder (DOM) columns. It holds header and content text formats,
 * fonts and colors, an optional total row with "more" and "less" filter thresholds and colors, and
 * width handling. The mouse wheel and the Up/Down keys scroll the host ladder through two host
 * calls, and the wheel does nothing while the host is auto-centering. Width changes are never
 * applied here; drag moves, ResetWidth and the context menu publish them through ResizeRequested
 * as a ResizeResult for a listener to apply. The Settings property round-trips all these values as
 * named SettingItems, and the context menu opens a ticks-width editor, resets the width, fits all
 * columns or toggles the header-like-total option.
 */
namespace DOMColumns
{
    using ColumnSizing;
    using ScalperColumns;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;
    using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

    /// <summary>
    /// Concrete columns supply ColumnId and may override TotalText, TotalValue, IsSeparator,
    /// IsLoading and ResizeTempDisabled; this base reports no separator, an empty total text and a
    /// NaN total value.
    /// </summary>
    internal abstract class DOMColumnBase : ScalperColumnBase
    {
        /// <summary>
        /// Pixel tolerance around the right edge within which IsOnResizeBorder reports a hit; for
        /// the last visible column the inner side of the zone is doubled.
        /// </summary>
        private const int ResizeAreaWidth = 3;
        /// <summary>
        /// One wheel notch; ProcessMouseWheel divides Delta by it with integer division, so a
        /// partial notch smaller than 120 counts as zero lines.
        /// </summary>
        private const int WheelDelta = 120;
        /// <summary>
        /// Column width expressed in ticks; the settings and setup-width editors keep it within
        /// 1..1000, and the menu text shows it cast to int.
        /// </summary>
        public double MinListTicks;
        /// <summary>
        /// Persisted through a hidden settings item so the column's order can be restored with the
        /// other settings.
        /// </summary>
        public int ColumnInternalOrdering;

        private string defaultHeaderText;
        /// <summary>
        /// Custom header text from settings; when it is null or empty, HeaderText falls back to
        /// DefaultHeaderText.
        /// </summary>
        private string headerText;

        private bool hidden;
        public bool Selected;
        private bool allowManageVisibility;

        private readonly bool resizeTempDisabled;
        private bool enabledTotal;
        private bool allowTotalFiltration;

        private StringFormat totalAlignment;

        private bool isSupportedUseHeaderLikeTotal;

        private bool useHeaderLikeTotal;
        private Color totalFilterBackColor;
        /// <summary>
        /// Replaced by a new brush whenever TotalFilterBackColor is assigned through its property,
        /// so drawing code can use it without building brushes itself; the other three filter
        /// brushes follow the same rule with their own colors.
        /// </summary>
        internal SolidBrush TotalFilterBackBrush;
        private Color totalFilterTextColor;
        internal SolidBrush TotalFilterTextBrush;

        /// <summary>
        /// USE_TOTAL_FILTER = Use More Filter
        /// Apply filter for column
        /// </summary>
        private bool useTotalFilter;

        /// <summary>
        /// Threshold for the "more" filter, 100 by default and edited in settings as a percent with
        /// a minimum of 0.
        /// </summary>
        private double totalFilterValue;

        private Color totalFilterLessBackColor;
        internal SolidBrush TotalFilterLessBackBrush;
        private Color totalFilterLessTextColor;
        internal SolidBrush TotalFilterLessTextBrush;

        /// <summary>
        /// USE_TOTAL_FILTER = Use Less Filter
        /// Apply filter for column
        /// </summary>
        private bool useTotalFilterLess;

        /// <summary>
        /// Threshold for the "less" filter, 100 by default and edited in settings as a percent with
        /// a minimum of 0.
        /// </summary>
        private double totalFilterLessValue;

        /// <summary>
        /// True while a width drag is in progress; ProcessMouseMove then turns every move into a
        /// ResizeRequested event, and ProcessMouseUp clears it.
        /// </summary>
        private bool resizeMode;
        private readonly IModifierKeys modifierKeys;
        /// <summary>
        /// Mouse X captured at the start of a drag; the requested width is resizeStartWidth plus
        /// the distance the pointer has moved from here.
        /// </summary>
        private int resizeStartX;
        private int resizeStartWidth;
        private readonly bool isLoading;
        private NativeAlignment contentAligment;
        protected StringFormat ContentStringFormat;
        private Font contentFont;
        private NativeAlignment headerAligment;
        private StringFormat headerStringFormat;
        private Font headerFont;
        /// <summary>
        /// Content width reached during the current paint pass; Draw resets it to MinContentWidth
        /// before each pass and saves the previous value in lastMaxContentWidth for ResetWidth.
        /// </summary>
        protected int MaxContentWidth;
        private int lastMaxContentWidth;
        /// <summary>
        /// Floor that Draw resets MaxContentWidth to; ResetWidth treats any value at or below 6 as
        /// not yet recorded in this pass.
        /// </summary>
        protected const int MinContentWidth = 6;
        private bool isLastVisibleColumn;
        /// <summary>
        /// Owner of column auto-sizing; when it is null or auto-sizing is on, the manual
        /// ticks-width option is hidden from both the context menu and the settings.
        /// </summary>
        private INotifyAutoSizeColumns supportAutoSizeColumns;
        /// <summary>
        /// Converts column coordinates to screen coordinates so the setup-width popup can be placed
        /// over the column header.
        /// </summary>
        private IPointToScreen pointToScreenConverter;

        /// <summary>
        /// Identifier that each concrete column must provide.
        /// </summary>
        public abstract string ColumnId { get; }

        /// <summary>
        /// Default column header text
        /// </summary>
        public string DefaultHeaderText
        {
            get
            {
                return this.defaultHeaderText;
            }
            set
            {
                this.defaultHeaderText = value;
            }
        }
        /// <summary>
        /// Column header
        /// </summary>
        public string HeaderText
        {
            get
            {
                if (!string.IsNullOrEmpty(this.headerText))
                    return this.headerText;
                return this.DefaultHeaderText;
            }
        }
        /// <summary>
        /// Current column state
        /// </summary>
        public bool Hidden
        {
            get
            {
                return this.hidden;
            }
            set
            {
                this.hidden = value;
            }
        }
        public virtual bool IsSeparator
        {
            get
            {
                return false;
            }
        }
        public bool AllowManageVisibility
        {
            get
            {
                return this.allowManageVisibility;
            }
            set
            {
                this.allowManageVisibility = value;
            }
        }
        public virtual bool ResizeTempDisabled
        {
            get
            {
                return this.resizeTempDisabled;
            }
        }
        /// <summary>
        /// A base column has no total; subclasses override TotalText and TotalValue to supply one,
        /// with NaN meaning no numeric total.
        /// </summary>
        public virtual string TotalText
        {
            get
            {
                return string.Empty;
            }
        }
        public virtual double TotalValue
        {
            get
            {
                return double.NaN;
            }
        }
        public bool EnabledTotal
        {
            get
            {
                return this.enabledTotal;
            }
            set
            {
                this.enabledTotal = value;
            }
        }
        public bool AllowTotalFiltration
        {
            get
            {
                return this.allowTotalFiltration;
            }
            set
            {
                this.allowTotalFiltration = value;
            }
        }
        public StringFormat TotalAlignment
        {
            get
            {
                return this.totalAlignment;
            }
            set
            {
                this.totalAlignment = value;
            }
        }

        /// <summary>
        /// Decides whether the header-like-total option is offered at all; it gates both the menu
        /// item and the visible settings item, and is itself restored from a hidden setting.
        /// </summary>
        public bool IsSupportedUseHeaderLikeTotal
        {
            get
            {
                return this.isSupportedUseHeaderLikeTotal;
            }
            protected set
            {
                this.isSupportedUseHeaderLikeTotal = value;
            }
        }
        /// <summary>
        /// Toggled by the context menu item and restored from settings; only code in this class can
        /// set it.
        /// </summary>
        public bool UseHeaderLikeTotal
        {
            get
            {
                return this.useHeaderLikeTotal;
            }
            private set
            {
                this.useHeaderLikeTotal = value;
            }
        }
        internal Color TotalFilterBackColor
        {
            get
            {
                return this.totalFilterBackColor;
            }
            private set
            {
                this.totalFilterBackColor = value;
                this.TotalFilterBackBrush = new SolidBrush(value);
            }
        }
        internal Color TotalFilterTextColor
        {
            get
            {
                return this.totalFilterTextColor;
            }
            private set
            {
                this.totalFilterTextColor = value;
                this.TotalFilterTextBrush = new SolidBrush(value);
            }
        }
        /// <summary>
        /// USE_TOTAL_FILTER = Use More Filter
        /// </summary>
        internal bool UseTotalFilter
        {
            get
            {
                return this.useTotalFilter;
            }
            private set
            {
                this.useTotalFilter = value;
            }
        }
        /// <summary>
        /// USE_TOTAL_FILTER = More Filter Value
        /// </summary>
        internal double TotalFilterValue
        {
            get
            {
                return this.totalFilterValue;
            }
            private set
            {
                this.totalFilterValue = value;
            }
        }
        internal Color TotalFilterLessBackColor
        {
            get
            {
                return this.totalFilterLessBackColor;
            }
            private set
            {
                this.totalFilterLessBackColor = value;
                this.TotalFilterLessBackBrush = new SolidBrush(value);
            }
        }
        internal Color TotalFilterLessTextColor
        {
            get
            {
                return this.totalFilterLessTextColor;
            }
            private set
            {
                this.totalFilterLessTextColor = value;
                this.TotalFilterLessTextBrush = new SolidBrush(value);
            }
        }
        /// <summary>
        /// USE_TOTAL_FILTER = Use Less Filter
        /// </summary>
        internal bool UseTotalFilterLess
        {
            get
            {
                return this.useTotalFilterLess;
            }
            private set
            {
                this.useTotalFilterLess = value;
            }
        }

        /// <summary>
        /// USE_TOTAL_FILTER = Less Filter Value
        /// </summary>
        internal double TotalFilterLessValue
        {
            get
            {
                return this.totalFilterLessValue;
            }
            private set
            {
                this.totalFilterLessValue = value;
            }
        }

        private bool ResizeMode
        {
            get
            {
                return this.resizeMode;
            }
            set
            {
                this.resizeMode = value;
            }
        }

        /// <summary>
        /// Reads the current modifier state from the injected provider and reports None when no
        /// provider was passed to the constructor.
        /// </summary>
        protected NativeModifierKeys ModifierKeys
        {
            get
            {
                return this.modifierKeys != null ? this.modifierKeys.ModifierKeys : NativeModifierKeys.None;
            }
        }

        /// <summary>
        /// Raised with this column and a requested width; this class never changes its own width,
        /// so resizing only takes effect if a listener handles the event.
        /// </summary>
        public event Action<ResizeResult> ResizeRequested;

        public virtual bool IsLoading
        {
            get
            {
                return this.isLoading;
            }
        }
        /// <summary>
        /// Subclass switches that decide which appearance settings are shown to the user; all three
        /// default to true.
        /// </summary>
        protected bool AllowCustomizeForeColor { get { return allowCustomizeForeColor; } set { allowCustomizeForeColor = value; } }
        protected bool AllowCustomizeContentAligment { get { return allowCustomizeContentAligment; } set { allowCustomizeContentAligment = value; } }
        protected bool AllowCustomizeFont { get { return allowCustomizeFont; } set { allowCustomizeFont = value; } }

        /// <summary>
        /// Each assignment rebuilds ContentStringFormat: Center maps to Center, Left to Near and
        /// any other value to Far, always vertically centered, single-line and trimmed with an
        /// ellipsis.
        /// </summary>
        public NativeAlignment ContentAligment { get { return this.contentAligment; }
            set {
                this.contentAligment = value;
                this.ContentStringFormat = new StringFormat()
                {
                    Alignment = contentAligment == NativeAlignment.Center ? StringAlignment.Center : ContentAligment == NativeAlignment.Left ? StringAlignment.Near : StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            } }

        public Font ContentFont { get { return this.contentFont; } set { this.contentFont = value; } }

        public NativeAlignment HeaderAligment
        {
            get
            {
                return this.headerAligment;
            }
            // Works like ContentAligment: each assignment replaces HeaderStringFormat using the
            // same mapping and the same vertical centering, no-wrap and ellipsis rules.
            set
            {
                this.headerAligment = value;
                this.HeaderStringFormat = new StringFormat()
                {
                    Alignment = headerAligment == NativeAlignment.Center ? StringAlignment.Center : HeaderAligment == NativeAlignment.Left ? StringAlignment.Near : StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            }
        }

        public StringFormat HeaderStringFormat { get { return this.headerStringFormat; } private set { this.headerStringFormat = value; } }

        public Font HeaderFont { get { return this.headerFont; } set { this.headerFont = value; } }

        /// <summary>
        /// Lower bound used by ResetWidth; it defaults to 20 and the settings editor keeps it
        /// within 1..1000.
        /// </summary>
        public int MinimalColumnWidth { get { return this.minimalColumnWidth; } set { this.minimalColumnWidth = value; } }

        /// <summary>
        /// Set by whoever arranges the columns; when true, IsOnResizeBorder widens the inner side
        /// of the resize hit zone.
        /// </summary>
        internal bool IsLastVisibleColumn { get { return this.isLastVisibleColumn; } set { this.isLastVisibleColumn = value; } }

        internal INotifyAutoSizeColumns SupportAutoSizeColumns { get { return this.supportAutoSizeColumns; } set { this.supportAutoSizeColumns = value; } }

        internal IPointToScreen PointToScreenConverter { get { return this.pointToScreenConverter; } set { this.pointToScreenConverter = value; } }

        public bool Resizable = true;

        private bool allowCustomizeForeColor = true;
        private bool allowCustomizeContentAligment = true;
        private bool allowCustomizeFont = true;
        private int minimalColumnWidth = 20;

        /// <summary>
        /// Assigning both alignments here makes ContentStringFormat and HeaderStringFormat exist
        /// before first use; totals start enabled, both thresholds start at 100, and both filters
        /// and filtration start off.
        /// </summary>
        public DOMColumnBase(ScalperGeneralSettings settings, Level2ModelBase host, IModifierKeys modifierKeys)
              : base(settings, host)
        {
            this.modifierKeys = modifierKeys;
            this.AllowManageVisibility = true;
            this.DefaultHeaderText = string.Empty;
            this.ContentAligment = NativeAlignment.Center;
            this.HeaderAligment = NativeAlignment.Center;
            this.EnabledTotal = true;
            this.TotalFilterValue = 100;
            this.TotalFilterLessValue = 100;
            this.UseTotalFilter = false;
            this.UseTotalFilterLess = false;
            this.AllowTotalFiltration = false;
            this.IsSupportedUseHeaderLikeTotal = true;
            this.UseHeaderLikeTotal = false;
        }

        /// <summary>
        /// Builds the context menu afresh on each call. The manual width item is added only when an
        /// auto-size owner exists with auto-sizing off and a screen converter is set, because its
        /// handler uses both without checking. Reset and fit-all items are always added. The
        /// header-like-total item is checkable, shows the current state and appears only when the
        /// option is supported.
        /// </summary>
        public virtual IEnumerable<NativeMenuItem> GetMenuItems()
        {
            var list = new List<NativeMenuItem>();
            if (this.SupportAutoSizeColumns != null && !this.SupportAutoSizeColumns.AutoSizeColumns && PointToScreenConverter != null)
                list.Add(new NativeMenuItem() { Text = loc._(DOMColumnsSR.SetupWidthManually((int)MinListTicks), null, Native.fntMsg), ClickType = NativeMenuClickType.Close, Action = OnSetupWidthClick });
            list.Add(new NativeMenuItem() { Text = loc._(DOMColumnsSR.ResetColumn, null, Native.fntMsg), ClickType = NativeMenuClickType.Close, Action = OnResetColumnClick });
            list.Add(new NativeMenuItem() { Text = loc._(DOMColumnsSR.AllColumnsFitWidth, null, Native.fntMsg), ClickType = NativeMenuClickType.Close, Action = OnFitAllColumnsWidthClick });

            if (this.IsSupportedUseHeaderLikeTotal)
                list.Add(new NativeMenuItem() { Text = loc._(DOMColumnsSR.SetupHeaderLikeTotalText, null, Native.fntMsg), ClickType = NativeMenuClickType.Close, IsCheckable = true, Checked = UseHeaderLikeTotal, Action = OnUseHeaderLikeTotalClick });
            return list;
        }

        /// <summary>
        /// Process mouse left button down event.
        /// cannot stop mouse down event !
        /// </summary>
        /// <param name="e">
        /// Event args.
        /// </param>
        /// <returns>
        /// Return <c>true</c> if this column stops event from being processed by another columns. Otherwise, return <c>false</c>.
        /// </returns>
        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            // Passes the event straight to the base and does not enter resize mode.
            return base.ProcessMouseDown(e);
        }

        /// <summary>
        /// Process mouse move event.
        /// </summary>
        /// <param name="e">
        /// Event args.
        /// </param>
        /// <returns>
        /// Return <c>true</c> if this column stops event from being processed by another columns. Otherwise, return <c>false</c>.
        /// </returns>
        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            // While no drag is in progress the base handles every move; during a drag the move is
            // handled even after the pointer has left the column rectangle.
            if (!this.Rectangle.Contains(e.Location) && !this.resizeMode)
                return base.ProcessMouseMove(e);
            if (!this.ResizeMode)
                return base.ProcessMouseMove(e);
            else
            {
                int val = e.X;
                // Clamping the pointer to the column's left edge limits how far a drag can shrink
                // the column. Example: start X 300 and start width 80 with the pointer at 320
                // gives 100; the pointer at 250 with the left edge at 260 gives 80 + (260 - 300) =
                // 40.
                if (e.X < this.Rectangle.Left)
                    val = this.Rectangle.Left;
                int num1 = val - this.resizeStartX;
                // The handler is copied to a local before the null check so an unsubscribe cannot
                // null it between the check and the call; every move during a drag is consumed.
                Action<ResizeResult> resizeFinished = this.ResizeRequested;
                if (resizeFinished != null)
                    resizeFinished(new ResizeResult(this, this.resizeStartWidth + num1));
                return true;
            }
        }

        /// <summary>
        /// Process mouse button up event.
        /// </summary>
        /// <param name="e">
        /// Event args.
        /// </param>
        /// <returns>
        /// Return <c>true</c> if this column stops event from being processed by another columns. Otherwise, return <c>false</c>.
        /// </returns>
        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            // A button release ends any drag and is consumed; without a drag the base handles it.
            if (!this.resizeMode)
                return base.ProcessMouseUp(e);
            this.ResizeMode = false;
            return true;
        }

        /// <summary>
        /// Process mouse wheel event.
        /// </summary>
        /// <param name="e">
        /// Event args.
        /// </param>
        /// <returns>
        /// Return <c>true</c> if this column stops event from being processed by another columns. Otherwise, return <c>false</c>.
        /// </returns>
        public override bool ProcessMouseWheel(ScalperMouseNativeEventArgs e)
        {
            // The wheel scrolls only over this column and only when the modifier state is neither
            // exactly Shift nor exactly Control; those cases go to the base.
            if (!this.Rectangle.Contains(e.Location) || this.ModifierKeys == NativeModifierKeys.Shift || this.ModifierKeys == NativeModifierKeys.Control)
                return base.ProcessMouseWheel(e);
            // Notches times the configured ticks to scroll, with the sign dropped. Delta -240 with
            // TicksToScroll 3 gives 2 * 3 = 6 lines, while Delta 60 gives 0 because of integer
            // division.
            int lines = Math.Abs(e.Delta / WheelDelta) * this.GeneralSettings.TicksToScroll;
            DOMDataModelBase hostDOMDataModelBase = this.Host as DOMDataModelBase;
            // In auto-centering mode the wheel does nothing and returns false, so other handlers
            // may still process it; this check applies only when the host is a DOMDataModelBase.
            if (hostDOMDataModelBase != null && hostDOMDataModelBase.AutoCenteringMode == AutoCenteringMode.AutoCentering)
                return false;
            // A negative delta calls Host.낿 and a positive one Host.낒 with the line count, the
            // same pairing the Down and Up keys use with a count of 1; a zero delta calls neither
            // but is still consumed.
            if (e.Delta < 0)
                this.Host.낿(lines);
            else if (e.Delta > 0)
                this.Host.낒(lines);
            return true;
        }

        /// <summary>
        /// Process key down event.
        /// </summary>
        /// <param name="e">
        /// Event args.
        /// </param>
        /// <returns>
        /// Return <c>true</c> if this column stops event from being processed by another columns. Otherwise, return <c>false</c>.
        /// </returns>
        public override bool ProcessKeyDown(NativeKeyEventArgs e)
        {
            // Up and Down are always consumed here and pass one line to the host; unlike the
            // wheel, this path ignores auto-centering mode and modifier keys.
            if (e.Key == NativeKey.Up)
            {
                this.Host.낒(1);
                return true;
            }
            if (e.Key == NativeKey.Down)
            {
                this.Host.낿(1);
                return true;
            }
            return base.ProcessKeyDown(e);
        }


        /// <summary>
        /// Get a Cursor.
        /// </summary>
        /// <param name="location">
        /// Mouse location.
        /// </param>
        /// <returns>
        /// Cursor or null.
        /// </returns>
        public override NativeCursors GetCursor(Point location)
        {
            return base.GetCursor(location);
        }

        /// <summary>
        /// Custom fore and back colors are discarded on every theme change. The four filter colors
        /// are then taken from the selected theme: the warning color behind "more" totals, the
        /// success color behind "less" totals and the secondary back color for both texts. Each
        /// color setter also builds a new brush.
        /// </summary>
        public override void OnThemeChanged()
        {
            this.ForeColor = Color.Empty;
            this.BackColor = Color.Empty;
            base.OnThemeChanged();

            this.TotalFilterBackColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningStatusColor;
            this.TotalFilterTextColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.TotalFilterLessBackColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SuccessColor;
            this.TotalFilterLessTextColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        }

        /// <summary>
        /// A set foreBrush wins. Otherwise, with alternative coloring on, even minorTick values,
        /// including the default 0, get the alternative text brush and odd values the main brush.
        /// Example: minorTick 4 gives the alternative brush and 3 the main one.
        /// </summary>
        protected virtual Brush GetColumnValueForeBrush(int minorTick = 0)
        {
            if (this.foreBrush != null)
                return this.foreBrush;
            if (this.GeneralSettings.UseAlternativeColoring && minorTick % 2 == 0)
                return this.GeneralSettings.AlternativeMainTextColor.Brush;
            return this.GeneralSettings.MainTextColor.Brush;
        }

        /// <summary>
        /// Before each paint the previous MaxContentWidth is saved and the tracker reset to its
        /// floor, so the width reached during base.Draw reflects only this pass.
        /// </summary>
        public override void Draw(Graphics gr)
        {
            lastMaxContentWidth = MaxContentWidth;
            MaxContentWidth = MinContentWidth;
            base.Draw(gr);
        }
        /// <summary>
        /// The getter builds a new list on every read, grouped into header, content and total
        /// sections; the setter applies only the items it finds by name, so any value absent from
        /// the list keeps its current state.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Sort keys 100 and 101 order the unnamed header and content groups.
                var sigroup_header = new SettingItemSeparatorGroup(String.Empty, 100);
                var sigroup_content = new SettingItemSeparatorGroup(String.Empty, 101);

                // The header text item holds the raw custom text rather than HeaderText, so an
                // unset header stays empty and the default appears only in the bracketed label.
                // Content font and alignment stay in the list but are hidden when the subclass
                // disallows customizing them, so they still round-trip.
                var list = new List<SettingItem>()
                {
                    new SettingItemBoolean(Native.ShowColumn, this.Visible)
                    {
                        // Hidden item that carries visibility through the settings round trip.
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemString(Native.HeaderText, this.headerText)
                    {
                        Text = $"[{ DefaultHeaderText}]",
                        SeparatorGroup= sigroup_header,
                    },
                    new SettingItemFont(Native.HeaderFont, this.HeaderFont)
                    {
                        Text = loc._(DOMColumnsSR.HeaderFont, null, Native.fntMsg),
                        UseGeneral = true,
                        SeparatorGroup = sigroup_header
                    },
                    new SettingItemAlignment(Native.HeaderAligment, this.HeaderAligment)
                    {
                        Text =  loc._(Native.HeaderAligment,null,Native.fntMsg),
                        SeparatorGroup= sigroup_header
                    },
                    new SettingItemInteger(Native.ColumnInternalOrdering, this.ColumnInternalOrdering)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemFont(Native.ContentFont, this.ContentFont)
                    {
                        Text = loc._(DOMColumnsSR.ContentFont, null, Native.fntMsg),
                        SortIndex = 130,
                        UseGeneral = true,
                        SeparatorGroup = sigroup_content,
                        VisibilityMode = AllowCustomizeFont? VisibilityMode.Visible: VisibilityMode.Hidden
                    },
                    new SettingItemAlignment(Native.Alignment, this.ContentAligment)
                    {
                        Text = loc._(Native.ContentAligment, null, Native.fntMsg),
                        SortIndex = 140,
                        SeparatorGroup= sigroup_content,
                        VisibilityMode = AllowCustomizeContentAligment ? VisibilityMode.Visible: VisibilityMode.Hidden
                    }
                };
                // When fore color customizing is allowed, one pair item carries both fore and back
                // colors; otherwise only a back color item is offered. Both use sort index 150.
                if (AllowCustomizeForeColor)
                {
                    list.Add(new SettingItemPairColor(Native.Colors, new PairColor(this.ForeColor, this.BackColor, loc._(Native.cscMsg, null, Native.fntMsg), loc._(Native.cscMsgC, null, Native.fntMsg)))
                    {
                        Text = loc._(DOMColumnsSR.ColumnStyle, null, Native.fntMsg),
                        SortIndex = 150,
                        SeparatorGroup = sigroup_content,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true
                    });
                }
                else
                { 
                    list.Add(new SettingItemColor(Native.BackColor, this.BackColor)
                    {
                        Text = loc._(DOMColumnsSR.BackColor, null, Native.fntMsg),
                        SortIndex = 150,
                        SeparatorGroup = sigroup_content,
                        AllowDisableColor = true
                    });
                }

                // Shown only when an auto-size owner exists and auto-sizing is off; accepts whole
                // numbers from 1 to 1000.
                list.Add(new SettingItemDouble(Native.MinListTicks, this.MinListTicks)
                {
                       Text = loc._(Native.LabelMinimalTicks, null, Native.fntMsg),
                       VisibilityMode = (this.SupportAutoSizeColumns == null || this.SupportAutoSizeColumns.AutoSizeColumns) ? VisibilityMode.Hidden : VisibilityMode.Visible,
                       Minimum = 1.0,
                       Maximum = 1000.0,
                       DecimalPlaces = 0,
                       Increment = 1.0,
                       SortIndex = 153,
                       SeparatorGroup = sigroup_content
                });
                list.Add(new SettingItemInteger(Native.MinimalColumnWidth, this.MinimalColumnWidth)
                {
                    Text = loc._(Native.MinimalColumnWidth, null, Native.fntMsg),
                    SortIndex = 155,
                    SeparatorGroup = sigroup_content,
                    Minimum = 1,
                    Maximum = 1000
                });

                // Named total group, sorted last with key 2000.
                var sigroup_gTotal = new SettingItemSeparatorGroup(loc._(Native.gTotal, null, Native.fntMsg), 2000);

                // Filter items are produced only when the column allows total filtration and
                // totals are enabled; otherwise the setter finds none of them and keeps the stored
                // filter state.
                if (AllowTotalFiltration && this.EnabledTotal)
                {
                    // Pair item whose checkbox is the "more" filter switch; Color1 holds the text
                    // color and Color2 the back color, matching what the setter reads back.
                    list.Add(new SettingItemPairColor(Native.UseTotalFilter, new PairColor(TotalFilterTextColor, TotalFilterBackColor, loc._(Native.cscMsg, null, Native.fntMsg), loc._(Native.cscMsgC,null,Native.fntMsg)))
                    {
                        Text = loc._(Native.UseTotalFilter,null,Native.fntMsg),
                        SortIndex = 300,
                        SeparatorGroup = sigroup_gTotal,
                        WithCheckBox = true,
                        Checked = UseTotalFilter
                    });
                    // Threshold entered as a percent, at least 0; its relation ties its enabled
                    // state to the UseTotalFilter checkbox.
                    list.Add(new SettingItemDouble(Native.totalFilterValue, TotalFilterValue)
                    {
                        Text = loc._(Native.percent, null, Native.fntMsg),
                        SortIndex = 2100,
                        SeparatorGroup = sigroup_gTotal,
                        Minimum = 0.0,
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                              {
                                { Native.UseTotalFilter, new List<object>() }
                              }
                          , aTemp_SettingItem_SettingItemRelationDelegate)
                    });

                    // Pair item whose checkbox is the "less" filter switch, with Color1 as text
                    // and Color2 as back color.
                    list.Add(new SettingItemPairColor(Native.UseTotalFilterLess, new PairColor(TotalFilterLessTextColor, TotalFilterLessBackColor, loc._(Native.cscMsg, null, Native.fntMsg), loc._(Native.cscMsgC, null, Native.fntMsg)))
                    {
                        Text = loc._(Native.UseTotalFilterLess, null, Native.fntMsg),
                        SortIndex = 2110,
                        SeparatorGroup = sigroup_gTotal,
                        WithCheckBox = true,
                        Checked = UseTotalFilterLess
                    });
                    // Threshold for the "less" filter; its relation ties its enabled state to the
                    // UseTotalFilterLess checkbox.
                    list.Add(new SettingItemDouble(Native.totalFilterLessValue, TotalFilterLessValue)
                    {
                        Text = loc._(Native.percent, null, Native.fntMsg),
                        SortIndex = 2120,
                        SeparatorGroup = sigroup_gTotal,
                        Minimum = 0.0,
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                            {
                                { Native.UseTotalFilterLess, new List<object>() }
                            }
                        , aTemp_SettingItem_SettingItemRelationDelegate_
                    )
                    });
                    // Hidden carrier so IsSupportedUseHeaderLikeTotal survives the round trip; the
                    // setter restores it before reading UseHeaderLikeTotal.
                    list.Add(new SettingItemBoolean(Native.selectedHeaderLikeTotal, this.IsSupportedUseHeaderLikeTotal)
                    {
                        SeparatorGroup = sigroup_gTotal,
                        VisibilityMode = VisibilityMode.Hidden
                    });
                    // The visible header-like-total toggle, added only when the option is
                    // supported.
                    if (this.IsSupportedUseHeaderLikeTotal)
                        list.Add(new SettingItemBoolean(DOMColumnsSR.UseHeaderLikeTotalText, this.UseHeaderLikeTotal)
                        {
                            Text = loc._(DOMColumnsSR.SetupHeaderLikeTotalText, null, Native.fntMsg),
                            SeparatorGroup = sigroup_gTotal
                        });
                }
                return list;
            }
            set
            {
                // The first lookups use as-casts, so an item with the expected name but another
                // item type is skipped rather than applied.
                SettingItemBoolean visible = value.GetItemByName(Native.ShowColumn) as SettingItemBoolean;
                if (visible != null)
                    this.Visible = (bool)visible.Value;
                SettingItemString header = value.GetItemByName(Native.HeaderText) as SettingItemString;
                if (header != null)
                    this.headerText = (string)header.Value;

                SettingItemFont hFont = value.GetItemByName(Native.HeaderFont) as SettingItemFont;
                if (hFont != null)
                    this.HeaderFont = (Font)hFont.Value;
                SettingItemAlignment hAlig = value.GetItemByName(Native.HeaderAligment) as SettingItemAlignment;
                if (hAlig != null)
                    this.HeaderAligment = (NativeAlignment)hAlig.Value;

                SettingItemDouble minTick = value.GetItemByName(Native.MinListTicks) as SettingItemDouble;
                if (minTick != null)
                    this.MinListTicks = (double)minTick.Value;
                SettingItemInteger colInternalOrdering = value.GetItemByName(Native.ColumnInternalOrdering) as SettingItemInteger;
                if (colInternalOrdering != null)
                    this.ColumnInternalOrdering = (int)colInternalOrdering.Value;
                

                // Colors is applied before BackColor, so when both items are present the
                // standalone back color is the one that remains.
                SettingItemPairColor colors = value.GetItemByName(Native.Colors) as SettingItemPairColor;
                if (colors != null && colors.Value is PairColor)
                {
                    this.ForeColor = ((PairColor)colors.Value).Color1;
                    this.BackColor = ((PairColor)colors.Value).Color2;
                }

                SettingItem backColor = value.GetItemByName(Native.BackColor);
                if (backColor != null)
                {
                    this.BackColor = (Color)backColor.Value;
                }
                SettingItem contentAligment = value.GetItemByName(Native.Alignment);
                if (contentAligment != null)
                {
                    this.ContentAligment = (NativeAlignment)contentAligment.Value;
                }
                SettingItem cFont = value.GetItemByName(Native.ContentFont);
                if (cFont != null)
                {
                    this.ContentFont = (Font)cFont.Value;
                }

                SettingItem minCWidth = value.GetItemByName(Native.MinimalColumnWidth);
                if (minCWidth != null)
                {
                    this.MinimalColumnWidth = (int)minCWidth.Value;
                }

                // The filter switch and its colors are applied only when the item holds a
                // PairColor; Color1 becomes the text color, Color2 the back color, and each color
                // setter rebuilds its brush.
                SettingItemPairColor totalfilter = value.GetItemByName(Native.UseTotalFilter) as SettingItemPairColor;
                if (totalfilter != null && totalfilter.Value as PairColor != null)
                {
                    this.UseTotalFilter = totalfilter.Checked;
                    this.TotalFilterTextColor = (totalfilter.Value as PairColor).Color1;
                    this.TotalFilterBackColor = (totalfilter.Value as PairColor).Color2;
                }
                SettingItem totalfilterValue = value.GetItemByName(Native.totalFilterValue);
                if (totalfilterValue != null)
                {
                   this.TotalFilterValue = (double)totalfilterValue.Value;
                }
                // Same handling for the "less" filter switch and its colors.
                SettingItemPairColor totalfilterLess = value.GetItemByName(Native.UseTotalFilterLess) as SettingItemPairColor;
                if (totalfilterLess != null && totalfilterLess.Value as PairColor != null)
                {
                    this.UseTotalFilterLess = totalfilterLess.Checked;
                    this.TotalFilterLessTextColor = (totalfilterLess.Value as PairColor).Color1;
                    this.TotalFilterLessBackColor = (totalfilterLess.Value as PairColor).Color2;
                }

                SettingItem totalfilterLessValue = value.GetItemByName(Native.totalFilterLessValue);
                if (totalfilterLessValue != null)
                {
                    this.TotalFilterLessValue = (double)totalfilterLessValue.Value;
                }
                // The support flag is restored first, then the toggle itself.
                SettingItem selectedAsTotalColor = value.GetItemByName(Native.selectedHeaderLikeTotal);
                if (selectedAsTotalColor != null)
                {
                    this.IsSupportedUseHeaderLikeTotal = (bool)selectedAsTotalColor.Value;
                }
                SettingItem useHeaderLikeTotal = value.GetItemByName(DOMColumnsSR.UseHeaderLikeTotalText);
                if (useHeaderLikeTotal != null)
                {
                    this.UseHeaderLikeTotal = (bool)useHeaderLikeTotal.Value;
                }
            }
        }

        /// <summary>
        /// Hit test for the right-edge resize zone. Example: with Right at 200 the zone is 197..203
        /// inclusive, or 194..203 for the last visible column, whose inner side is doubled.
        /// </summary>
        public bool IsOnResizeBorder(int aColumnLastX)
        {
            return this.Rectangle.Right - (this.IsLastVisibleColumn ? 2 : 1) * ResizeAreaWidth <= aColumnLastX && this.Rectangle.Right + ResizeAreaWidth >= aColumnLastX;
        }

        /// <summary>
        /// Public entry point for raising ResizeRequested with a result built elsewhere; nothing
        /// happens when there are no subscribers.
        /// </summary>
        public void RaiseResizeRequested(ResizeResult x)
        {
            if (this.ResizeRequested != null)
                this.ResizeRequested(x);
        }

        /// <summary>
        /// Requests the width the content needed. If MaxContentWidth has not risen above 6 since
        /// Draw reset it, the value saved before that reset is used instead, and the result never
        /// falls below MinimalColumnWidth. Example: current 6, last 45 and minimum 20 give 45; last
        /// 10 gives 20.
        /// </summary>
        public void ResetWidth()
        {
            var minwidth = MaxContentWidth <= 6 ? lastMaxContentWidth : MaxContentWidth;
            RaiseResizeRequested(new ResizeResult(this, Math.Max(minwidth, MinimalColumnWidth)));
        }

        /// <summary>
        /// Relation callback for the "more" threshold: when the changed item is the UseTotalFilter
        /// pair, the dependent item's Enabled follows its checkbox. It returns true only when
        /// Enabled actually changed; other items, non-pair items and exceptions return false, and
        /// exceptions are logged at error level.
        /// </summary>
        private bool aTemp_SettingItem_SettingItemRelationDelegate(SettingItemRelationParameters x)
        {
            bool result = false;
            try
            {
                if (x.ChangedItem.Name.Equals(Native.UseTotalFilter))
                {
                    SettingItemPairColor changedItem = x.ChangedItem as SettingItemPairColor;
                    if (changedItem != null)
                    {
                        bool enabled = changedItem.Checked;
                        if (enabled != x.DependentItem.Enabled)
                        {
                            x.DependentItem.Enabled = enabled;
                            // в случае когда есть необходимость поменять значение, то даже когда false, возвращаем true
                            result = true;
                        }
                    }
                }  
            } catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
            return result;
        }
        /// <summary>
        /// Same rule for the "less" threshold, keyed on UseTotalFilterLess.
        /// </summary>
        private bool aTemp_SettingItem_SettingItemRelationDelegate_(SettingItemRelationParameters x)
        {
            bool result = false;
            try
            {
                if (x.ChangedItem.Name.Equals(Native.UseTotalFilterLess))
                {
                    SettingItemPairColor changedItem = x.ChangedItem as SettingItemPairColor;
                    if (changedItem != null)
                    {
                        bool enabled = changedItem.Checked;
                        if (enabled != x.DependentItem.Enabled)
                        {
                            x.DependentItem.Enabled = enabled;
                            // в случае когда есть необходимость поменять значение, то даже когда false, возвращаем true
                            result = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
            return result;
        }

        /// <summary>
        /// Opens an integer editor through an application plugin command, seeded with MinListTicks
        /// truncated to int and limited to 1..1000.
        /// </summary>
        private void OnSetupWidthClick(NativeMenuItem x)
        {
            SettingItemInteger plugin = new SettingItemInteger(DOMColumnsSR.SetTicksHeaderText, (int)this.MinListTicks)
            {
                Minimum = 1,
                Maximum = 1000,
                UseTradingNumeric = true
            };

            // The popup is placed 24 pixels above the column's top-left corner, converted to
            // screen coordinates. It is 24 high and MinListTicks wide but at least 50, so 30 ticks
            // gives a width of 50.
            var headerLocationShow = new Point(this.Rectangle.Left, this.Rectangle.Top - 24);
            headerLocationShow = PointToScreenConverter.PointToScreen(headerLocationShow.X, headerLocationShow.Y);
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = DOMColumnsSR.SetTicksTitle,
                Parameters = new PluginParameters()
                         .Add("Plugin", plugin)
                         .Add("Point", new Point(headerLocationShow.X, headerLocationShow.Y))
                         .Add(PluginInternalParametersSR.InternalSize, new Size(Math.Max(50, (int)MinListTicks), 24))
                         .Add(PluginInternalParametersSR.InternalBasicControlSpaceEnabled, false)
                         .Add(PluginInternalParametersSR.AllowResizeListener, true)
                         .Add("ResultAction", new Action<object>(result =>
                         {
                             // Only a non-zero int result is applied, after which the auto-size
                             // owner reapplies the column sizes; any other result leaves the width
                             // unchanged.
                             if (result is int && (int)result != 0)
                             {
                                 this.MinListTicks = (int)result;
                                 this.SupportAutoSizeColumns.ApplyColumnSizes();
                             }
                         }))
            });
        }
        private void OnResetColumnClick(NativeMenuItem x)
        {
            this.ResetWidth();
        }

        /// <summary>
        /// Fitting all columns is left to the auto-size owner and does nothing when none is set.
        /// </summary>
        private void OnFitAllColumnsWidthClick(NativeMenuItem x)
        {
            if (this.SupportAutoSizeColumns != null)
                this.SupportAutoSizeColumns.FitAllColumnsWidth();
        }

        private void OnUseHeaderLikeTotalClick(NativeMenuItem x)
        {
            // Flips the toggle; the next GetMenuItems call builds the item's checked state from
            // the new value.
            this.UseHeaderLikeTotal = !this.UseHeaderLikeTotal;
        }
    }
}
