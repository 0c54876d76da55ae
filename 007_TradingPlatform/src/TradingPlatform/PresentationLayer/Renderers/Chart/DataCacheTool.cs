/*
 * Base class for chart drawing tools. It holds a tool's geometry as an array of [time ticks,
 * price] points, its look as pens and brushes built from color, width and style, and its lock
 * state and time-frame visibility. The static factory maps a DrawingType to a concrete tool, and
 * Clone rebuilds a copy through that factory plus a round trip of the Settings list. Setting
 * Color, Width, Style, FontColor or BilletColor rebuilds the matching pens or brushes, so
 * InitBlock must create the pen objects before any of those setters run. Events report settings
 * changes, moves and selection changes to subscribers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;

#nullable enable annotations

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class DataCacheTool : ICloneable, IDrawing, ICustomizable, ISaveAsTemplate, ISetAsDefault, IDisposable, IChartContextToolbar
    {
        private Font _font;
        private System.Drawing.Color _fontColor;
        private Brush _billetBrush;
        private Brush _billetBrushHighlight;
        private System.Drawing.Color _billetColor;
        private Brush _fontBrush;
        private Brush _fontBrushHighlight;
        private System.Drawing.Color _hoverColor;
        private System.Drawing.Color _color;
        private int _width;
        private LineStyle _style;
        private LineStyle _styleRay;
        private Pen _penGeneral;
        private Pen _pen;
        private Pen _penRay;
        private Pen _penHighlight;
        private Pen _penRayHighlight;
        private Pen _penHover;
        private Pen _penRayHover;
        private Pen _penHalo;
        protected int ColorAlpha;
        private int _idNumber;
        private int _winNum;
        private bool _isBackground;
        private Symbol? _symbol;
        /// <summary>
        /// Each inner array holds two values: index 0 is a time in DateTime ticks stored as a
        /// double, and index 1 is a price, as GetPoint and SetPoint read and write them. The base
        /// constructor does not allocate this array; InitPoints, AddMorePoints, RemoveLastPoints or
        /// the Points setter do.
        /// </summary>
        private double[][] _points;
        private int _pointsInitialized;
        private int _hitTestSize;
        private bool _allowIsBackgroundProperty;
        private DrawingBilletPosition _billetPosition;
        private DrawingAvailability _availability;
        private DrawingRayType _rayType;
        private DrawingSelectionMode _selectionMode;
        private DrawingCreationMode _creationMode;
        private DrawingCreationType _drawingCreationType;
        private string _customName;
        /// <summary>
        /// Backing delegate for OnSettingsChanged; it is raised by SettingsChanged, which runs on
        /// every State assignment and at the end of both settings setters.
        /// </summary>
        private Action<DataCacheTool>? _onSettingsChanged;
        private string _id;
        private DrawingState _state;
        private bool _moveToBackground;
        private Action<DataCacheTool, long>? _onMoveToolEvent;
        private Action<DataCacheTool, long, DrawingSelectionState>? _onSelectionStateChangedEvent;

        /// <summary>
        /// Replaced as a whole by the Settings setter when a TimeFrameConfig item is present; the
        /// range items that follow then change fields on that new object.
        /// </summary>
        private TimeFrameConfig _timeFrameConfig = new();
        /// <summary>
        /// Starts true and is set back to true by SetPoint and by the Settings setter, marking that
        /// points derived from the placed points need to be computed again.
        /// </summary>
        private bool _forceUpdateAdditionalPoints = true;
        private bool _isCloneAllowed = true;
        private bool _isTemplateAllowed = true;

        /// <summary>
        /// Readonly: the Settings setter loads new values into this object's Settings instead of
        /// replacing it, so anyone holding VisibilityConfig keeps seeing current values.
        /// </summary>
        private readonly ChartVisibilityConfig _visibilityConfig = new();

        /// <summary>
        /// The base setup runs in a fixed order: flags and modes first, then InitBlock for pens,
        /// brushes and style, then the custom name. Points are left to derived code.
        /// </summary>
        protected DataCacheTool()
        {
            AllowIsBackgroundProperty = true;
            CreationMode = DrawingCreationMode.ByMouse;
            // Writes the field directly, because the Availability setter ignores values when
            // SupportGlobalAvailability is false, and that virtual would be read before the
            // derived constructor has run.
            _availability = DrawingAvailability.Graphic;
            State = DrawingState.Normal;
            // InitBlock is virtual and runs from here, so a derived override executes before the
            // derived class's own constructor body and its field initializers are in place.
            InitBlock();
            CustomName = string.Empty;
        }

        /// <summary>
        /// Returns a new tool with default state for a drawing type, or null for any type not
        /// listed. Several values map to the same class, so the returned tool's Type can differ
        /// from the value passed in. Clone depends on this mapping for every tool it copies.
        /// </summary>
        public static DataCacheTool? Create(DrawingType toolType)
        {
            return toolType switch
            {
                DrawingType.Text => new TextDataCacheTool(),
                DrawingType.EditableText => new TextDataCacheTool { IsFixed = true },
                DrawingType.WingdingUp => new UpArrowDataCacheTool(),
                DrawingType.WingdingDown => new DownArrowDataCacheTool(),
                DrawingType.InfoLine => new InfoLineDataCacheTool(),
                DrawingType.GannGrid => new GannGridDataCacheTool(),
                DrawingType.GannFan => new GannFanDataCacheTool(),
                DrawingType.GannLine => new GannLineDataCacheTool(),
                DrawingType.FibonacciTimeZone => new FibonacciTimeZoneDataCacheTool(),
                DrawingType.FibonacciTimeExtension => new FibonacciTimeExtensionDataCacheTool(),
                DrawingType.FibonacciTimeExpansion => new FibonacciTimeExpansionDataCacheTool(),
                DrawingType.FibonacciPhiChannel => new FibonacciPhiChannelDataCacheTool(),
                DrawingType.FibonacciFans => new FibonacciFansDataCacheTool(),
                DrawingType.FibonacciEllipse => new FibonacciEllipseDataCacheTool(),
                DrawingType.FibonacciSpiral => new FibonacciSpiralDataCacheTool(),
                DrawingType.FibonacciArc => new FibonacciArcDataCacheTool(),
                DrawingType.FibonacciPriceExpansion => new FibonacciPriceExpansionDataCacheTool(),
                DrawingType.FibonacciRetracement => new FibonacciRetracementDataCacheTool(),
                DrawingType.FibonacciPriceExtension => new FibonacciPriceExtensionDataCacheTool(),
                DrawingType.IxvevioFibonacciPriceExtension => new IxvevioFibonacciPriceExtensionDataCacheTool(),
                DrawingType.IxvevioFibonacciRetracementMoveUp => new IxvevioFibonacciRetracementMoveUpDataCacheTool(),
                DrawingType.IxvevioFibonacciRetracementMoveDown => new IxvevioFibonacciRetracementMoveDownDataCacheTool(),
                DrawingType.RegressionChannel => new PriceChannelDataCacheTool(),
                DrawingType.AndrewsPitchfork => new AndrewsPitchforkDataCacheTool(),
                DrawingType.Ellipse => new EllipseDataCacheTool(),
                DrawingType.Circle => new CircleDataCacheTool(),
                DrawingType.VerticalLine => new VerticalLineDataCacheTool(),
                DrawingType.HorizontalLine => new HorizontalLineDataCacheTool(),
                DrawingType.CrossLine => new CrossLineDataCacheTool(),
                DrawingType.POC => new POCLineDataCacheTool(),
                DrawingType.WeekPOC => new WeekPOCLineDataCacheTool(),
                DrawingType.AlertHorizontalLine => new AlertHorizontalLineDataCacheTool(),
                DrawingType.AlertVerticalLine => new AlertVerticalLineDataCacheTool(),
                DrawingType.Line => new LineDataCacheTool(),
                DrawingType.LineArrow => new LineArrowDataCacheTool(),
                DrawingType.Rectangle => new RectangleDataCacheTool(),
                DrawingType.Triangle => new TriangleDataCacheTool(),
                DrawingType.Polygon => new PolygonDataCacheTool(),
                DrawingType.LineAngle => new LineAngleDataCacheTool(),
                DrawingType.Label => new LabelDataCacheTool(),
                DrawingType.Regression => new RegressionChanelDataCacheTool(),
                DrawingType.ABCPattern => new ABCPatternDataCacheTool(),
                DrawingType.ButterflyGartley => new ButterflyGartleyDataCacheTool(),
                DrawingType.ProfileFixedRange => new CustomProfileDataCacheTool(),
                DrawingType.VolumeProfileSimple => new CustomProfileDataCacheTool(), // the tool's own Type (a saved fixed-range profile was not made again)
                DrawingType.HistoricalVolatility => new HistoricalVolatilityDataCacheTool(),
                DrawingType.VolumeProfile => new VolumeProfileDataCacheTool(),
                DrawingType.PriceTargets => new PriceTargetsDataCacheTool(),
                DrawingType.VolumeProfileToolNG => new VolumeProfileNGDataCacheTool(),
                DrawingType.TPAStrategyTool => new TPAStrategyDataCacheTool(),
                DrawingType.ShadedCurrentDate => new WhaleSplashDataCacheTool(),
                DrawingType.VolumeWave => new VolumeWaveDataCacheTool(),
                DrawingType.NoteMarker => new NoteMarkerDataCacheTool(),
                DrawingType.Comment => new CommentDataCacheTool(),
                DrawingType.AngledLine => new AngledLineDataCacheTool(),
                DrawingType.PriceRange => new PriceRangeDataCacheTool(),
                DrawingType.DateRange => new DateRangeDataCacheTool(),
                DrawingType.HarmonicProfile => new HarmonicProfileDataCacheTool(),
                DrawingType.FlipLines => new FlipLinesDataCacheTool(),
                DrawingType.VIPAnalysis => new VIPAnalysisDataCacheTool(),
                DrawingType.GaleLines => new GaleLinesDataCacheTool(),
                DrawingType.TreadLines => new TreadLinesDataCacheTool(),
                DrawingType.ArcLine => new ArcDataCacheTool(),
                // the tools' own Types, under which they are saved (a saved drawing of these was not made again)
                DrawingType.TEXT => new TextDataCacheTool(),
                DrawingType.TEXT_FIXED => new TextDataCacheTool { IsFixed = true },
                DrawingType.Fibonacci => new FibonacciRetracementDataCacheTool(),
                DrawingType.Butterfly => new ButterflyGartleyDataCacheTool(),
                DrawingType.GannGridExtention => new GannGridDataCacheTool(),
                DrawingType.TPATool => new TPAStrategyDataCacheTool(),
                DrawingType.Arc3P => new ArcDataCacheTool(),
                DrawingType.ArrowUp => new UpArrowDataCacheTool(),
                DrawingType.ArrowDown => new DownArrowDataCacheTool(),
                // the VWAP drawing the volume-analysis bar creates (no tool was made for it), under both names
                DrawingType.VWAP => new ChartTools.CustomVwapDataCacheTool(),
                DrawingType.CustomVWAP => new ChartTools.CustomVwapDataCacheTool(),
                _ => null
            };
        }

        /// <summary>
        /// Creates every pen first, then sets font, theme colors, styles and width. The setters for
        /// Color, Style, StyleRay and Width change these pen objects in place, so the pens must
        /// exist before those setters run. Otherwise their swallowed exceptions would leave the
        /// pens null.
        /// </summary>
        protected virtual void InitBlock()
        {
            // Only a starting value; the Width assignment below sets HitTestSize again through
            // UpdateHitTestSize.
            HitTestSize = 0;
            PenGeneral = new Pen(System.Drawing.Color.Empty);
            Pen = new Pen(System.Drawing.Color.Empty);
            PenRay = new Pen(System.Drawing.Color.Empty);
            PenHighlight = new Pen(System.Drawing.Color.Empty);
            PenRayHighlight = new Pen(System.Drawing.Color.Empty);
            PenHover = new Pen(System.Drawing.Color.Empty);
            PenRayHover = new Pen(System.Drawing.Color.Empty);
            PenHalo = new Pen(System.Drawing.Color.Empty);
            // PenHalo is used directly by ThemeChanged and by the Width setter, outside any null
            // check, so it must be created before either of them runs.
            PenHalo.SetLineCap(LineCap.Round, LineCap.Round, DashCap.Round);
            ColorAlpha = 38;
            Font = Plugins.Resources.Fonts.TableDefault;
            // At this point the width is still 0, so the pens get the theme color with width 0
            // until Width is assigned below.
            ThemeChanged(true);
            Style = LineStyle.Solid;
            StyleRay = LineStyle.Solid;
            // With Width 1, PenHalo gets width 5 and HitTestSize becomes 25.
            Width = 1;
            RayType = DrawingRayType.NoRay;
            SelectionMode = DrawingSelectionMode.All;
            Localize();
            IsBackground = false;
            TimeFrameConfig = new TimeFrameConfig();
            // Each State assignment also raises SettingsChanged for any subscriber at that moment.
            State = DrawingState.Normal;
        }

        /// <summary>
        /// Applies the selected theme's colors through the property setters, so the pens and the
        /// font and billet brushes are rebuilt from the new colors. The base class never reads
        /// applyToTable.
        /// </summary>
        public virtual void ThemeChanged(bool applyToTable)
        {
            // Color has no equality check, so this always rebuilds the five pens derived from it,
            // even when the theme color is unchanged.
            Color = Application.Instance.Themes.SelectedTheme.WarningColor;
            PenHalo.Color = System.Drawing.Color.Empty;
            FontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            BilletColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            // ShadowBrush and DotPen are replaced with new objects on every call, so callers
            // should read them again after a theme change instead of caching them.
            ShadowBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            DotPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        public virtual void Localize()
        {
        }

        /// <summary>
        /// Replaces Points with `level` fresh points, each [0, 0]; any existing coordinates are
        /// discarded. Use AddMorePoints to grow the array and keep the existing values.
        /// </summary>
        protected virtual void InitPoints(int level)
        {
            Points = new double[level][];
            for (var i = 0; i < Points.Length; i++)
            {
                Points[i] = new double[2];
            }
        }

        /// <summary>
        /// Grows Points by `count` zeroed points at the end and keeps the existing coordinates. A
        /// count of zero or less changes nothing. The whole outer array is replaced, so references
        /// to the old Points array no longer track the tool.
        /// </summary>
        public void AddMorePoints(int count)
        {
            if (count <= 0)
            {
                return;
            }

            var newArray = new double[Points.Length + count][];
            for (var j = 0; j < Points.Length; j++)
            {
                // Each kept point gets a new two-element array, so references held elsewhere to
                // the old inner arrays are detached from the tool as well.
                newArray[j] = [Points[j][0], Points[j][1]];
            }

            for (var i = Points.Length; i < Points.Length + count; i++)
            {
                newArray[i] = new double[2];
            }

            Points = newArray;
        }

        /// <summary>
        /// Keeps the first Points.Length − count points, copied into new arrays; a count of zero or
        /// less changes nothing. Example: 5 points with count 2 leaves points 0 to 2.
        /// </summary>
        public void RemoveLastPoints(int count)
        {
            if (count <= 0)
            {
                return;
            }

            // The count must not exceed Points.Length. A larger count gives a negative array size,
            // and the array creation throws OverflowException before Points is touched.
            var newArray = new double[Points.Length - count][];
            for (var i = 0; i < newArray.Length; i++)
            {
                newArray[i] = [Points[i][0], Points[i][1]];
            }

            Points = newArray;
        }

        /// <summary>
        /// Returns a deep copy of the points, so the caller can change it without affecting the
        /// tool, and later changes to the tool do not reach the copy.
        /// </summary>
        public double[][] CopyPoints()
        {
            var pointsCopy = new double[Points.Length][];
            for (var i = 0; i < Points.Length; i++)
            {
                // Cloning a double[] copies its values, so a shallow Clone of each inner array is
                // enough for a full copy.
                pointsCopy[i] = (double[])Points[i].Clone();
            }

            return pointsCopy;
        }

        public virtual void OnRemoved()
        {
        }

        public virtual void Dispose()
        {
        }

        /// <summary>
        /// Applies the current color, width and main style to Pen. Any exception is swallowed, so a
        /// failure can leave the pen partly updated and callers are never told. The other Update
        /// methods follow the same pattern with their own color and style.
        /// </summary>
        private void UpdatePen()
        {
            try
            {
                Pen.Color = _color;
                Pen.Width = _width;
                Utils.ProcessPen(Pen, _style);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Squares the halo width and truncates to int: Width 1 gives a halo of 5 and a HitTestSize
        /// of 25, and Width 3 gives 7 and 49.
        /// </summary>
        private void UpdateHitTestSize()
        {
            HitTestSize = (int)Math.Pow(PenHalo.Width, 2);
        }

        /// <summary>
        /// PenGeneral follows Color and Width but always uses LineStyle.Solid, whatever Style is
        /// set to.
        /// </summary>
        private void UpdatePenGeneral()
        {
            try
            {
                PenGeneral.Color = _color;
                PenGeneral.Width = _width;
                Utils.ProcessPen(PenGeneral, LineStyle.Solid);
            }
            catch
            {
                // ignored
            }
        }

        private void UpdatePenRay()
        {
            try
            {
                PenRay.Color = _color;
                PenRay.Width = _width;
                Utils.ProcessPen(PenRay, _styleRay);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// The highlight pens use ColorHighlight, which is the line color moved halfway toward
        /// white, with the same width and style as their normal pens.
        /// </summary>
        private void UpdatePenHighlight()
        {
            try
            {
                PenHighlight.Color = ColorHighlight;
                PenHighlight.Width = _width;
                Utils.ProcessPen(PenHighlight, _style);
            }
            catch
            {
                // ignored
            }
        }

        private void UpdatePenRayHighlight()
        {
            try
            {
                PenRayHighlight.Color = ColorHighlight;
                PenRayHighlight.Width = _width;
                Utils.ProcessPen(PenRayHighlight, _styleRay);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// The hover pens use HoverColor rather than Color. Their color changes only through the
        /// HoverColor setter, while Width, Style and StyleRay update their other properties.
        /// </summary>
        private void UpdatePenHover()
        {
            try
            {
                PenHover.Color = HoverColor;
                PenHover.Width = _width;
                Utils.ProcessPen(PenHover, _style);
            }
            catch
            {
                // ignored
            }
        }

        private void UpdatePenRayHover()
        {
            try
            {
                PenRayHover.Color = HoverColor;
                PenRayHover.Width = _width;
                Utils.ProcessPen(PenRayHover, _styleRay);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Combines the optional LeftRay and RightRay boolean settings with the current ray type. A
        /// missing key leaves that side as it was, and each side turns on or off without changing
        /// the other. Each present value must be a boxed bool for the casts to succeed.
        /// </summary>
        protected static DrawingRayType GetRayType(IList<SettingItem> settings, DrawingRayType rayType)
        {
            var settingsHolder = new SettingsHolder(settings);

            if (settingsHolder.TryGetValue(Constants.LeftRay, out var item))
            {
                if ((bool)item.Value!)
                {
                    // Example: the current RightRay with LeftRay true becomes DoubleRay, and
                    // LeftRay or DoubleRay stays as it is.
                    rayType = rayType switch
                    {
                        DrawingRayType.NoRay => DrawingRayType.LeftRay,
                        DrawingRayType.RightRay => DrawingRayType.DoubleRay,
                        _ => rayType
                    };
                }
                else
                {
                    rayType = rayType switch
                    {
                        DrawingRayType.DoubleRay => DrawingRayType.RightRay,
                        DrawingRayType.LeftRay => DrawingRayType.NoRay,
                        _ => rayType
                    };
                }
            }

            // The right side is applied to the result of the left step. Example: NoRay with
            // LeftRay true and RightRay false becomes LeftRay, then stays LeftRay.
            if (settingsHolder.TryGetValue(Constants.RightRay, out item))
            {
                if ((bool)item.Value!)
                {
                    rayType = rayType switch
                    {
                        DrawingRayType.NoRay => DrawingRayType.RightRay,
                        DrawingRayType.LeftRay => DrawingRayType.DoubleRay,
                        _ => rayType
                    };
                }
                else
                {
                    rayType = rayType switch
                    {
                        DrawingRayType.DoubleRay => DrawingRayType.LeftRay,
                        DrawingRayType.RightRay => DrawingRayType.NoRay,
                        _ => rayType
                    };
                }
            }

            return rayType;
        }

        /// <summary>
        /// Moves each RGB channel halfway toward 255 and keeps alpha. A channel of 0 becomes 127,
        /// 255 stays 255, and fractions are truncated by the int cast.
        /// </summary>
        protected static System.Drawing.Color GetLighterColor(System.Drawing.Color srcColor)
        {
            // Example: R = 100 gives (255 − 100) × 0.5 + 100 = 177.5, which becomes 177.
            var red = (255 - srcColor.R) * 0.5f + srcColor.R;
            var green = (255 - srcColor.G) * 0.5f + srcColor.G;
            var blue = (255 - srcColor.B) * 0.5f + srcColor.B;
            return System.Drawing.Color.FromArgb(srcColor.A, (int)red, (int)green, (int)blue);
        }

        /// <summary>
        /// Tools whose Availability is not Graphic belong to the shared global cache rather than to
        /// one chart's drawing collection. A change to Availability therefore moves which
        /// collection callers look the tool up in.
        /// </summary>
        public IChartDrawingsCollection GetRelatedCollection(Chart chart)
        {
            if (Availability != DrawingAvailability.Graphic)
            {
                return CompositeToolsCache.GlobalCache;
            }

            return chart.Drawings;
        }

        protected virtual void OnSymbolChanged()
        {
        }

        public abstract DrawingType Type { get; }

        public Font Font
        {
            get => _font;
            set => _font = value;
        }

        public Pen DotPen { get; private set; }

        public SolidBrush ShadowBrush { get; private set; }


        /// <summary>
        /// Rebuilds both font brushes only when the color actually changes, disposing the old
        /// brushes first. Because the field starts as the default Color, a first assignment of that
        /// same value returns early and creates no brushes.
        /// </summary>
        public System.Drawing.Color FontColor
        {
            get => _fontColor;
            set
            {
                if (_fontColor == value)
                {
                    return;
                }

                _fontColor = value;
                // Null-conditional because no brush exists before the first real color change.
                FontBrush?.Dispose();
                FontBrush = new SolidBrush(_fontColor);
                FontBrushHighlight?.Dispose();
                FontBrushHighlight = new SolidBrush(FontColorHighlight);
            }
        }

        /// <summary>
        /// Computed on each read from the current font color, so it always matches the latest
        /// FontColor.
        /// </summary>
        private System.Drawing.Color FontColorHighlight => GetLighterColor(_fontColor);

        public Brush BilletBrush
        {
            get => _billetBrush;
            private set => _billetBrush = value;
        }

        public Brush BilletBrushHighlight
        {
            get => _billetBrushHighlight;
            private set => _billetBrushHighlight = value;
        }

        /// <summary>
        /// An empty color gives fully transparent brushes for both states. Otherwise the normal
        /// brush uses the color with alpha forced to 127, about half opaque, and the highlight
        /// brush uses the color unchanged. New brushes are created on every assignment, even with
        /// the same color.
        /// </summary>
        public System.Drawing.Color BilletColor
        {
            get => _billetColor;
            set
            {
                _billetColor = value;
                // Checks IsEmpty rather than alpha, so an explicitly transparent but non-empty
                // color still goes through the FromArgb branch below.
                if (BilletColor.IsEmpty)
                {
                    BilletBrush = new SolidBrush(System.Drawing.Color.Transparent);
                    BilletBrushHighlight = new SolidBrush(System.Drawing.Color.Transparent);
                    return;
                }

                BilletBrush = new SolidBrush(System.Drawing.Color.FromArgb(127, BilletColor));
                BilletBrushHighlight = new SolidBrush(BilletColor);
            }
        }

        public Brush FontBrush
        {
            get => _fontBrush;
            private set => _fontBrush = value;
        }

        public Brush FontBrushHighlight
        {
            get => _fontBrushHighlight;
            private set => _fontBrushHighlight = value;
        }

        /// <summary>
        /// Skips the work when the color is unchanged. Otherwise only the two hover pens are
        /// updated, because no other pen uses HoverColor.
        /// </summary>
        public System.Drawing.Color HoverColor
        {
            get => _hoverColor;
            set
            {
                if (_hoverColor == value)
                {
                    return;
                }

                _hoverColor = value;
                UpdatePenHover();
                UpdatePenRayHover();
            }
        }

        /// <summary>
        /// Updates every pen that follows the line color: main, ray, both highlight pens and
        /// general. The hover pens and PenHalo are not changed here.
        /// </summary>
        public virtual System.Drawing.Color Color
        {
            get => _color;
            set
            {
                _color = value;
                UpdatePen();
                UpdatePenHighlight();
                UpdatePenRayHighlight();
                UpdatePenRay();
                UpdatePenGeneral();
            }
        }

        private System.Drawing.Color ColorHighlight => GetLighterColor(_color);

        /// <summary>
        /// Width feeds every pen and also the halo. PenHalo is 4 wider than the line, and
        /// HitTestSize is the square of the halo width; for example, Width 2 gives a halo of 6 and
        /// a HitTestSize of 36.
        /// </summary>
        public virtual int Width
        {
            get => _width;
            set
            {
                try
                {
                    // The field is stored before the pen updates, so it keeps the new value even
                    // if a later step throws and the catch below swallows it.
                    _width = value;
                    UpdatePen();
                    UpdatePenRay();
                    UpdatePenHighlight();
                    UpdatePenRayHighlight();
                    UpdatePenHover();
                    UpdatePenRayHover();
                    UpdatePenGeneral();
                    // Only PenHalo's width is set here. ThemeChanged resets its color to Empty.
                    PenHalo.Width = _width + 4;
                    UpdateHitTestSize();
                }
                catch
                {
                    // ignored
                }
            }
        }

        /// <summary>
        /// Changes the dash style of the main, hover and highlight pens only. The ray pens follow
        /// StyleRay, and PenGeneral stays solid.
        /// </summary>
        public virtual LineStyle Style
        {
            get => _style;
            set
            {
                _style = value;
                UpdatePen();
                UpdatePenHover();
                UpdatePenHighlight();
            }
        }

        /// <summary>
        /// Same as Style but for the three ray pens; it is protected so only tool classes can set a
        /// separate ray style.
        /// </summary>
        protected virtual LineStyle StyleRay
        {
            get => _styleRay;
            set
            {
                _styleRay = value;
                UpdatePenRay();
                UpdatePenRayHover();
                UpdatePenRayHighlight();
            }
        }

        public Pen PenGeneral
        {
            get => _penGeneral;
            private set => _penGeneral = value;
        }

        /// <summary>
        /// The pen objects are assigned only in InitBlock, and the Update methods change them in
        /// place. Renderers that hold a reference therefore see later color, width and style
        /// changes without reading the property again.
        /// </summary>
        public Pen Pen
        {
            get => _pen;
            private set => _pen = value;
        }

        public Pen PenRay
        {
            get => _penRay;
            private set => _penRay = value;
        }

        public Pen PenHighlight
        {
            get => _penHighlight;
            private set => _penHighlight = value;
        }

        public Pen PenRayHighlight
        {
            get => _penRayHighlight;
            private set => _penRayHighlight = value;
        }

        public Pen PenHover
        {
            get => _penHover;
            private set => _penHover = value;
        }

        public Pen PenRayHover
        {
            get => _penRayHover;
            private set => _penRayHover = value;
        }

        public Pen PenHalo
        {
            get => _penHalo;
            private set => _penHalo = value;
        }

        /// <summary>
        /// Keeps Id in step with the number by rebuilding it from Constants.Prefix on each
        /// assignment. The Settings setter writes _idNumber directly and does not update Id, so it
        /// relies on a later IdNumber assignment, as Clone makes, for that.
        /// </summary>
        public int IdNumber
        {
            get => _idNumber;
            set
            {
                _idNumber = value;
                Id = Constants.Prefix + _idNumber;
            }
        }

        public string Name => Type.GetDescription();

        public int WinNum
        {
            get => _winNum;
            set => _winNum = value;
        }

        public bool IsBackground
        {
            get => _isBackground;
            set => _isBackground = value;
        }

        public TimeFrameConfig TimeFrameConfig
        {
            get => _timeFrameConfig;
            private set => _timeFrameConfig = value;
        }

        /// <summary>
        /// OnSymbolChanged runs on every assignment, including when the same symbol is set again.
        /// </summary>
        public Symbol? Symbol
        {
            get => _symbol;
            set
            {
                _symbol = value;
                OnSymbolChanged();
            }
        }

        /// <summary>
        /// Counts the placed points, excluding the trailing ones derived from them. Example: 5
        /// points with 2 additional gives 3, so GetPoint and SetPoint accept indexes 0 to 2.
        /// </summary>
        public int PointLevel => Points.Length - AdditionalPointsCount;

        public double[][] Points
        {
            get => _points;
            set => _points = value;
        }

        /// <summary>
        /// By default a tool accepts only as many points as it currently holds.
        /// </summary>
        public virtual int MaxPointsCount => Points.Length;

        public virtual int MinPointsCount => 1;

        public virtual int AdditionalPointsCount => 0;

        public int PointsInitialized
        {
            get => _pointsInitialized;
            set => _pointsInitialized = value;
        }

        public int HitTestSize
        {
            get => _hitTestSize;
            private set => _hitTestSize = value;
        }

        protected bool AllowIsBackgroundProperty
        {
            get => _allowIsBackgroundProperty;
            set => _allowIsBackgroundProperty = value;
        }

        public virtual bool SupportGlobalAvailability => true;

        public virtual bool ForceGlobalAvailability => false;

        public virtual bool CanChangeAvailability => SupportGlobalAvailability;

        public virtual bool IsSavingAllowed => true;

        public bool ForceUpdateAdditionalPoints
        {
            get => _forceUpdateAdditionalPoints;
            set => _forceUpdateAdditionalPoints = value;
        }

        public DrawingBilletPosition BilletPosition
        {
            get => _billetPosition;
            protected set => _billetPosition = value;
        }

        /// <summary>
        /// Writes are ignored when the tool does not support global availability, so such a tool
        /// keeps the value set in the constructor. The setter is internal, so only this assembly
        /// can change it.
        /// </summary>
        public DrawingAvailability Availability
        {
            get => _availability;
            internal set
            {
                if (SupportGlobalAvailability == false)
                {
                    return;
                }

                _availability = value;
            }
        }

        public DrawingRayType RayType
        {
            get => _rayType;
            protected set => _rayType = value;
        }

        public DrawingSelectionMode SelectionMode
        {
            get => _selectionMode;
            protected set => _selectionMode = value;
        }

        public DrawingCreationMode CreationMode
        {
            get => _creationMode;
            private set => _creationMode = value;
        }

        public DrawingCreationType DrawingCreationType
        {
            get => _drawingCreationType;
            protected set => _drawingCreationType = value;
        }

        public string CustomName
        {
            get => _customName;
            protected set => _customName = value;
        }

        /// <summary>
        /// Makes a tool of the same Type and copies state through the Settings round trip. The new
        /// tool keeps its own IdNumber, and PointsInitialized is copied again after the settings.
        /// Type must be one that Create maps, since its result is used without a null check.
        /// </summary>
        public virtual object Clone()
        {
            var drawing = Create(Type);
            // Saved before the settings are applied, because the Settings setter copies the
            // source's id number into the new tool.
            var id = drawing!.IdNumber;
            drawing.Settings = Settings;
            // Restores the new tool's own number and, through the setter, rebuilds its Id, which
            // the Settings setter does not do.
            drawing.IdNumber = id;
            drawing.PointsInitialized = PointsInitialized;
            return drawing;
        }

        public event Action<DataCacheTool>? OnSettingsChanged
        {
            add => _onSettingsChanged += value;
            remove => _onSettingsChanged -= value;
        }


        /// <summary>
        /// Notifies subscribers on the calling thread with this tool as the argument; nothing
        /// happens when no one has subscribed.
        /// </summary>
        protected void SettingsChanged()
        {
            _onSettingsChanged?.Invoke(this);
        }

        /// <summary>
        /// Builds a fresh list on every read. Hidden items carry the tool's identity, state and
        /// window for saving and restoring, and visible items are the ones a user edits. The setter
        /// reads items back by key and skips keys that are absent, so a partial list changes only
        /// what it contains.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // Type, creation mode, state and availability are stored as ints, and the setter
                // casts them back to their enums.
                IList<SettingItem> settings =
                [
                    new SettingItemInteger(Constants.IdNumber, IdNumber)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemInteger(Constants.Type, (int) Type)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemInteger(Constants.CreationMode, (int) CreationMode)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemInteger(Constants.State, (int) State)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemInteger(Constants.WinNum, WinNum)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemInteger(Constants.Availability, (int) Availability)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemGroup(Constants.VisibilityConfig, VisibilityConfig.Settings)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    },
                    new SettingItemString(Constants.CustomName, CustomName)
                    {
                        Text = loc._(Constants.Custom, default, Constants.NameDisplayed),
                    },
                    new SettingItemBoolean(Constants.IsBackground, IsBackground)
                    {
                        Text = loc._(Constants.MoveToBackground, default, Constants.NameDisplayed),
                        VisibilityMode = AllowIsBackgroundProperty ? VisibilityMode.All : VisibilityMode.Hidden,
                        SortIndex = 1
                    },
                    new SettingItemBoolean(Constants.IsLocked, State == DrawingState.Locked)
                    {
                        Text = loc._(Constants.Locked, default, Constants.NameDisplayed),
                        SortIndex = 2
                    },
                    new SettingItemLineOptions(Constants.Line, new LineOptions
                    {
                        Color = _color,
                        LineStyle = _style,
                        Width = _width,
                        WithCheckBox = false,
                    })
                    {
                        Text = loc._(Constants.Line, default, Constants.NameDisplayed),
                        SortIndex = 30
                    },
                ];
                // Stays null without a symbol, so the points item then has no tick lookup, and no
                // instrument item is added to the list.
                Func<double, VariableTick>? variableTickMethod = null;
                if (Symbol != null)
                {
                    settings.Add(
                        new SettingItemSymbol(Constants.InstrumentName, Symbol)
                        {
                            VisibilityMode = VisibilityMode.Hidden
                        });

                    variableTickMethod = Symbol.FindVariableTick;
                }

                // Points is passed by reference, not copied. The setter reads this item back
                // through GetCopy.
                settings.Add(new SettingitemPoints(Constants.PointsName, Points)
                {
                    SeparatorGroup = new SettingItemSeparatorGroup(Constants.Points, 2147483646),
                    PointsInitialized = PointsInitialized,
                    FindVariableTick = variableTickMethod
                });
                // Stores the point count so the setter can enlarge Points before copying the saved
                // coordinates into it.
                settings.Add(new SettingItemInteger(Constants.PointsLevel, Points.Length)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemInteger(Constants.PointsInitialized, PointsInitialized)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                var timeframesGroup = new SettingItemSeparatorGroup(Constants.TimeFrameSeparator, int.MaxValue);
                // The item gets a clone, so edits made through it do not reach the live config
                // until the list is applied through the setter.
                settings.Add(new SettingItemTimeFrameConfig(Constants.TimeFrameConfig, (TimeFrameConfig) TimeFrameConfig.Clone())
                {
                    Text = loc._(Constants.TimeFrame, default, Constants.NameDisplayed),
                    SortIndex = 100,
                    SeparatorGroup = timeframesGroup
                });
                // Each time unit gets its own range item with a minimum of 1. The setter applies
                // these after the whole TimeFrameConfig item, so they decide the final ranges.
                settings.Add(new SettingItemIntegerRange(Constants.SecondsRangeName, TimeFrameConfig.SecondsRange)
                {
                    Text = loc._(Constants.Seconds, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.MinutesRangeName, TimeFrameConfig.MinutesRange)
                {
                    Text = loc._(Constants.Minutes, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.HoursRangeName, TimeFrameConfig.HoursRange)
                {
                    Text = loc._(Constants.Hours, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.DaysRangeName, TimeFrameConfig.DaysRange)
                {
                    Text = loc._(Constants.Days, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.WeeksRangeName, TimeFrameConfig.WeeksRange)
                {
                    Text = loc._(Constants.Weeks, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.MonthsRangeName, TimeFrameConfig.MonthsRange)
                {
                    Text = loc._(Constants.Months, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                settings.Add(new SettingItemIntegerRange(Constants.YearsRangeName, TimeFrameConfig.YearsRange)
                {
                    Text = loc._(Constants.Years, default, Constants.NameDisplayed),
                    SortIndex = 0,
                    SeparatorGroup = timeframesGroup,
                    Increment = 1,
                    Minimum = 1
                });
                return settings;
            }
            // Applies items in a fixed order, where a later item can override an earlier one. It
            // then marks derived points for recalculation and raises SettingsChanged once at the
            // end, in addition to any raised by State assignments along the way.
            set
            {
                var settingsHolder = new SettingsHolder(value);

                if (settingsHolder.TryGetValue(Constants.IdNumber, out var item))
                {
                    // Sets the field directly, so Id is not rebuilt from the restored number here.
                    _idNumber = (int)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.IsBackground, out item))
                {
                    IsBackground = (bool)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.IsLocked, out item))
                {
                    // The State item, read further down, is applied after this one. When both are
                    // present, the stored State wins over the locked flag. Each assignment raises
                    // SettingsChanged.
                    State = (bool)item.Value! ? DrawingState.Locked : DrawingState.Normal;
                }

                if (settingsHolder.TryGetValue(Constants.Line, out item))
                {
                    var value1 = (LineOptions)item.Value!;

                    // Each of these setters updates pens, and Width runs last and updates every
                    // pen again with the final color and style.
                    Color = value1.Color;
                    Style = value1.LineStyle;
                    Width = value1.Width;
                }

                if (settingsHolder.TryGetValue(Constants.CreationMode, out item))
                {
                    CreationMode = (DrawingCreationMode)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.State, out item))
                {
                    // The value is unboxed straight to the enum, so the stored item must hold an
                    // int or a DrawingState.
                    State = (DrawingState)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.WinNum, out item))
                {
                    WinNum = (int)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.Availability, out item))
                {
                    // Goes through the Availability setter, so the stored value is ignored for
                    // tools that do not support global availability.
                    Availability = (DrawingAvailability)(int)item.Value!;
                }

                // Applied only when the item is a group whose value is a settings list; anything
                // else under this key is ignored.
                if (settingsHolder.TryGetValue(Constants.VisibilityConfig, out item) && item is SettingItemGroup { Value: IList<SettingItem> visibilitySettings })
                {
                    VisibilityConfig.Settings = visibilitySettings;
                }

                if (settingsHolder.TryGetValue(Constants.InstrumentName, out item))
                {
                    Symbol = (Symbol)item.Value!;
                }

                // Points is only ever enlarged here, never shrunk. InitPoints discards current
                // coordinates, which the points item below then fills in.
                if (settingsHolder.TryGetValue(Constants.PointsLevel, out item))
                {
                    var points = (int)item.Value!;
                    if (Points.Length < points)
                    {
                        InitPoints(points);
                    }
                }

                // Copies the saved points into the existing Points array; points beyond the
                // shorter of the two lengths are left alone.
                if (settingsHolder.TryGetValue(Constants.PointsName, out item))
                {
                    // Uses GetCopy rather than the item's Value. Array.Copy then puts that
                    // result's inner arrays into Points.
                    var points = (double[][])item.GetCopy().Value!;
                    // Example: a tool with 3 points and 2 saved points replaces points 0 and 1 and
                    // keeps point 2. With 2 points and 4 saved points, the last two saved points
                    // are dropped.
                    var length = Math.Min(Points.Length, points.Length);
                    if (length > 0)
                    {
                        Array.Copy(points, Points, length);
                    }
                }

                if (settingsHolder.TryGetValue(Constants.PointsInitialized, out item))
                {
                    PointsInitialized = (int)item.Value!;
                }

                // Takes the item's object itself as the new config, so the range items below
                // change that same object.
                if (settingsHolder.TryGetValue(Constants.TimeFrameConfig, out item))
                {
                    TimeFrameConfig = (TimeFrameConfig)item.Value!;
                }

                // This and the following range items overwrite the matching range in the config
                // set above, whether that config came from this list or was already there.
                if (settingsHolder.TryGetValue(Constants.SecondsRangeName, out item))
                {
                    TimeFrameConfig.SecondsRange = (NumberRange<int>) item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.MinutesRangeName, out item))
                {
                    TimeFrameConfig.MinutesRange = (NumberRange<int>) item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.HoursRangeName, out item))
                {
                    TimeFrameConfig.HoursRange = (NumberRange<int>)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.DaysRangeName, out item))
                {
                    TimeFrameConfig.DaysRange = (NumberRange<int>)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.WeeksRangeName, out item))
                {
                    TimeFrameConfig.WeeksRange = (NumberRange<int>)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.MonthsRangeName, out item))
                {
                    TimeFrameConfig.MonthsRange = (NumberRange<int>)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.YearsRangeName, out item))
                {
                    TimeFrameConfig.YearsRange = (NumberRange<int>)item.Value!;
                }

                if (settingsHolder.TryGetValue(Constants.CustomName, out item))
                {
                    CustomName = item.Value!.ToString()!;
                }

                // Set after all points and settings are loaded, so derived points are computed
                // from the restored coordinates.
                ForceUpdateAdditionalPoints = true;

                // A single notification for the whole list, sent after all items above have been
                // applied.
                SettingsChanged();
            }
        }

        /// <summary>
        /// Maps setting names to image keys for the context toolbar. A new Hashtable is built on
        /// each read, so changes made by a caller are not kept.
        /// </summary>
        public virtual Hashtable Image => new()
        {
            {Constants.IsBackground, Constants.HammerN},
            {Constants.IsLocked, Constants.LockN24},
        };

        /// <summary>
        /// Only the locked flag has an alternate image for its active state.
        /// </summary>
        public virtual Hashtable ActiveImage => new()
        {
            {Constants.IsLocked, Constants.LockC24}
        };

        /// <summary>
        /// The short list for the chart context toolbar: background, line options and lock. The
        /// setter applies the same three keys the same way the full Settings setter does.
        /// </summary>
        public virtual IList<SettingItem> ContextSettings
        {
            get
            {
                List<SettingItem> settings =
                [
                    new SettingItemBoolean(Constants.IsBackground, IsBackground, 2147483644)
                    {
                        Text = loc._(Constants.MoveToBackground, default, Constants.NameDisplayed),
                        VisibilityMode = AllowIsBackgroundProperty ? VisibilityMode.All : VisibilityMode.Hidden
                    },
                    new SettingItemLineOptions(Constants.Line, new LineOptions
                    {
                        Color = _color,
                        LineStyle = _style,
                        Width = _width,
                        WithCheckBox = false,
                    })
                    {
                        Text = loc._(Constants.Line, default, Constants.NameDisplayed)
                    },
                    new SettingItemBoolean(Constants.IsLocked, State == DrawingState.Locked, 2147483645)
                    {
                        Text = loc._(Constants.Locked, default, Constants.NameDisplayed)
                    }
                ];
                return settings;
            }
            // No ForceUpdateAdditionalPoints here, since none of these items change points.
            // SettingsChanged still fires, after any fired by the State assignment.
            set
            {
                var settings = (Dictionary<string, SettingItem>)new SettingsHolder(value);

                if (settings.TryGetValue(Constants.IsBackground, out var item))
                {
                    IsBackground = (bool)item.Value!;
                }

                if (settings.TryGetValue(Constants.IsLocked, out item))
                {
                    State = (bool)item.Value! ? DrawingState.Locked : DrawingState.Normal;
                }

                if (settings.TryGetValue(Constants.Line, out item))
                {
                    var value1 = (LineOptions)item.Value!;

                    Color = value1.Color;
                    Style = value1.LineStyle;
                    Width = value1.Width;
                }

                SettingsChanged();
            }
        }

        public bool IsCloneAllowed
        {
            get => _isCloneAllowed;
            protected set => _isCloneAllowed = value;
        }

        public bool IsTemplateAllowed
        {
            get => _isTemplateAllowed;
            protected set => _isTemplateAllowed = value;
        }

        public string Id
        {
            get => _id;
            internal set => _id = value;
        }

        /// <summary>
        /// Raises SettingsChanged on every assignment, even when the value is unchanged.
        /// </summary>
        public DrawingState State
        {
            get => _state;
            set
            {
                _state = value;
                SettingsChanged();
            }
        }

        /// <summary>
        /// Always the same object, created with the tool.
        /// </summary>
        public ChartVisibilityConfig VisibilityConfig => _visibilityConfig;

        public bool MoveToBackground
        {
            get => _moveToBackground;
            set => _moveToBackground = value;
        }

        /// <summary>
        /// Returns a placed point as a DateTime and a price. The index must be below PointLevel, so
        /// additional points cannot be read this way; a negative index passes the check and then
        /// fails on the array access.
        /// </summary>
        public (DateTime time, double value) GetPoint(int pointIndex)
        {
            // Example: with PointLevel 3, index 3 gives 3 < 4 and throws, while index 2 gives 3 <
            // 3, which is false, and passes.
            if (PointLevel < pointIndex + 1)
            {
                throw new ArgumentException($"{Constants.LowerLevelPoint}{PointLevel}", nameof(pointIndex));
            }

            var point = Points[pointIndex];
            // Ticks are stored as a double. At current dates a double is spaced 128 ticks apart,
            // so the time returned can differ from the one set by up to that rounding.
            return (new DateTime((long) point[0]), point[1]);
        }

        /// <summary>
        /// Writes a placed point in place, keeping the same inner array, and marks the derived
        /// points for recalculation. It applies the same index check as GetPoint.
        /// </summary>
        public void SetPoint(int pointIndex, DateTime time, double price)
        {
            if (PointLevel < pointIndex + 1)
            {
                throw new ArgumentException($"{Constants.LowerLevelPoint}{PointLevel}", nameof(pointIndex));
            }

            var point = Points[pointIndex];
            point[0] = time.Ticks;
            point[1] = price;
            ForceUpdateAdditionalPoints = true;
        }

        public virtual void OnFinishCreationTool()
        {
        }

        /// <summary>
        /// Only raises OnMoveToolEvent with the chart id; the base class does nothing else on a
        /// move.
        /// </summary>
        public void OnMoveTool(long chartId)
        {
            _onMoveToolEvent?.Invoke(this, chartId);
        }

        public virtual void OnMoveFinished()
        {
        }


        public event Action<DataCacheTool, long>? OnMoveToolEvent
        {
            add => _onMoveToolEvent += value;
            remove => _onMoveToolEvent -= value;
        }

        public void OnUpdateTool()
        {
        }

        /// <summary>
        /// Forwards the chart id and the new selection state to the subscribers of
        /// OnSelectionStateChangedEvent.
        /// </summary>
        public void OnSelectionStateChanged(long chartId, DrawingSelectionState state)
        {
            _onSelectionStateChangedEvent?.Invoke(this, chartId, state);
        }

        public event Action<DataCacheTool, long, DrawingSelectionState>? OnSelectionStateChangedEvent
        {
            add => _onSelectionStateChangedEvent += value;
            remove => _onSelectionStateChangedEvent -= value;
        }

        /// <summary>
        /// Starts from the full Settings list and removes the per-instance entries by key, so a
        /// default template keeps only shared settings. Removing a key the list does not contain
        /// does nothing.
        /// </summary>
        public virtual IList<SettingItem> DefaultSetting
        {
            get
            {
                Dictionary<string, SettingItem> settings = new SettingsHolder(Settings);
                settings.Remove(Constants.IdNumber);
                settings.Remove(Constants.TimeFrameSettings);
                settings.Remove(Constants.PointsInitialized);
                settings.Remove(Constants.PointsName);
                settings.Remove(Constants.Points);
                settings.Remove(Constants.InstrumentName);
                settings.Remove(Constants.IsLocked);
                settings.Remove(Constants.WinNum);
                settings.Remove(Constants.CreationMode);
                settings.Remove(Constants.PointsLevel);
                settings.Remove(Constants.VisibilityConfig);
                return settings.Values.ToList();
            }
        }

        /// <summary>
        /// The template methods below pass this tool to the Configuration singleton, which does the
        /// saving, listing and applying.
        /// </summary>
        public void SetAsDefault()
        {
            Configuration.Instance.UpdateDefaultTemplate(this);
        }

        public void SaveAsTemplate()
        {
            Configuration.Instance.OpenNewTemplateWindow(this);
        }

        /// <summary>
        /// Templates are looked up by this tool's Type, so tools that Create maps to the same class
        /// but that report different Types see different template lists.
        /// </summary>
        public IChartObjectTemplate[] AvailableTemplates
        {
            get
            {
                var templates = Configuration.Instance.GetTemplates(Type);
                return templates;
            }
        }

        /// <summary>
        /// Applies the template without a chart; the overload below passes one along.
        /// </summary>
        public void ApplyTemplate(IChartObjectTemplate template)
        {
            Configuration.Instance.ApplyTemplate(template, this, null);
        }

        public void ApplyTemplate(IChartObjectTemplate template, Chart? chart)
        {
            Configuration.Instance.ApplyTemplate(template, this, chart);
        }

        public void RenameTemplate(IChartObjectTemplate template)
        {
            Configuration.Instance.RenameTemplate(template);
        }

        public void RemoveTemplate(IChartObjectTemplate template)
        {
            Configuration.Instance.RemoveTemplate(template);
        }
    }
}
