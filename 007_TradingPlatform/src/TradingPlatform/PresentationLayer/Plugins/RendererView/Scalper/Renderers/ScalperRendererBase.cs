/*
 * Base class for scalper ladder renderers. It turns each row's flags into highlight brushes,
 * paints back panels and last-trade brackets, and exposes all related options as setting items.
 * The Settings getter builds the option list from the current fields, and the setter reads the
 * same item names back into those fields, so the two sides must stay in step. OnThemeChanged
 * resets every color slot to the selected theme. The protected PopulateUpdateParam, DrawHighlight
 * and DrawBrackets are for derived renderers: the first picks a row's brushes, pen and item type,
 * and the other two paint a cell with such a brush and pen. A color resource left as Color.Empty
 * counts as switched off and leaves its brush null or unchanged.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.RendererView.Scalper.Renderers
{
    /// <summary>
    /// IsSupported* flags are capabilities that decide which setting items exist and which
    /// highlights may apply. Show* flags and LastVisible are the user's on/off choices within those
    /// capabilities, loaded by the Settings setter.
    /// </summary>
    internal abstract class ScalperRendererBase : SettingsBase
    {
        /// <summary>
        /// Typed view of the model passed to the constructor. PopulateUpdateParam reads
        /// CurrentPriceDirection from it when last trades are colored by price change. The as-cast
        /// leaves it null when the model is of another type.
        /// </summary>
        protected readonly TradingPlatform.PresentationLayer.Renderers.Scalper.Model.DOMDataModelBase dataModel;
        /// <summary>
        /// Capability switches, all set to true in the constructor. Clearing one drops both its
        /// setting items in the Settings getter and its highlighting in PopulateUpdateParam.
        /// </summary>
        private bool isSupportedHighlightingLastTrade;
        private bool isSupportedHighlightingBestBid;
        private bool isSupportedHighlightingBestAsk;
        private bool isSupportedHighlightingSpread;
        private bool isSupportedValueVisualisationSettings;
        /// <summary>
        /// User choices that gate drawing. They decide whether brackets are drawn, whether the last
        /// trade is handled at all (lastVisible), and whether best ask, best bid and spread rows
        /// get their colors.
        /// </summary>
        private bool showBrackets;
        private bool lastVisible;
        private bool showAskLevel;
        private bool showBidLevel;
        private bool showSpread;
        /// <summary>
        /// Back panel options, assigned from the setting items' integer values by a direct enum
        /// cast; only DrawHighlight reads them.
        /// </summary>
        public RendererView.Scalper.BarStartPosition BarStartPosition;
        protected RendererView.Scalper.BackPanelMode BackPanelMode;
        protected RendererView.Scalper.InitialColorMode InitialColorMode;
        private RendererView.Scalper.LastTradeColoringType lastTradeColoringType;
        /// <summary>
        /// Font and cell colors for best bid and best ask rows. PopulateUpdateParam skips any whose
        /// Color is Color.Empty.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.ColorResource BestBidFontColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource BestAskFontColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource BestBidCellColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource BestAskCellColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource SpreadColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource SpreadFontColor;
        /// <summary>
        /// Last-trade colors. The plain Last* set is used in Default mode and as the fallback for
        /// the other modes. The OnBid/OnAsk sets serve OnSideType and the OnUp/OnDown sets serve
        /// OnPriceChangeType. The shadow color has no setting item and is set only by the theme.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketShadowColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastFontColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketOnBidColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastFontOnBidColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastOnBidColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketOnAskColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastFontOnAskColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastOnAskColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketOnDownColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastFontOnDownColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastOnDownColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastBracketOnUpColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastFontOnUpColor;
        private TradingPlatform.PresentationLayer.Renderers.ColorResource LastOnUpColor;
        /// <summary>
        /// Public so the capability can be turned off from outside the class; both the Settings
        /// getter and PopulateUpdateParam check it.
        /// </summary>
        public bool IsSupportedHighlightingLastTrade
        {
            get => isSupportedHighlightingLastTrade; set => isSupportedHighlightingLastTrade = value;
        }
        public bool IsSupportedHighlightingBestBid
        {
            get => isSupportedHighlightingBestBid; set => isSupportedHighlightingBestBid = value;
        }
        public bool IsSupportedHighlightingBestAsk
        {
            get => isSupportedHighlightingBestAsk; set => isSupportedHighlightingBestAsk = value;
        }
        public bool IsSupportedHighlightingSpread
        {
            get => isSupportedHighlightingSpread; set => isSupportedHighlightingSpread = value;
        }
        /// <summary>
        /// When false, the whole back-panel group (mode, bar start position, initial color) is left
        /// out of the setting items.
        /// </summary>
        protected bool IsSupportedValueVisualisationSettings { get => isSupportedValueVisualisationSettings; set => isSupportedValueVisualisationSettings = value; }
        protected bool ShowBrackets { get => showBrackets; set => showBrackets = value; }
        protected bool LastVisible { get => lastVisible; set => lastVisible = value; }
        protected bool ShowAskLevel { get => showAskLevel; set => showAskLevel = value; }
        protected bool ShowBidLevel { get => showBidLevel; set => showBidLevel = value; }
        protected bool ShowSpread { get => showSpread; set => showSpread = value; }
        /// <summary>
        /// Written only by the constructor and the Settings setter. The "Colouring mode" item
        /// stores it as the integer 0, 1 or 2.
        /// </summary>
        public RendererView.Scalper.LastTradeColoringType LastTradeColoringType { get => lastTradeColoringType; private set => lastTradeColoringType = value; }
        /// <summary>
        /// Enables every highlight capability. It starts with last-trade handling and best bid,
        /// best ask and spread highlighting off, and brackets on. It then creates one color
        /// resource per slot; the actual colors arrive later through OnThemeChanged or the Settings
        /// setter.
        /// </summary>
        protected ScalperRendererBase(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperGeneralSettings settings,
            TradingPlatform.PresentationLayer.Renderers.LadderView.Model.Level2ModelBase dataModel, IModifierKeys modifierKeys) : base(settings, dataModel, modifierKeys)
        {
            this.dataModel = dataModel as TradingPlatform.PresentationLayer.Renderers.Scalper.Model.DOMDataModelBase;
            IsSupportedHighlightingLastTrade = true;
            IsSupportedHighlightingBestBid = true;
            IsSupportedHighlightingBestAsk = true;
            IsSupportedHighlightingSpread = true;
            IsSupportedValueVisualisationSettings = true;

            #region Variables
            // These defaults apply until Settings is assigned, and they decide which checkboxes
            // the Settings getter first shows as ticked.
            LastVisible = false;
            ShowBrackets = true;
            ShowAskLevel = false;
            ShowBidLevel = false;
            ShowSpread = false;

            this.LastTradeColoringType = RendererView.Scalper.LastTradeColoringType.Default;

            // Each slot is its own instance, so assigning one color through Settings or
            // OnThemeChanged leaves every other slot untouched.
            this.BestBidFontColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.BestAskFontColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.BestBidCellColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.BestAskCellColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.SpreadFontColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.SpreadColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.LastBracketColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastBracketShadowColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastFontColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.LastBracketOnAskColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastFontOnAskColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastOnAskColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.LastBracketOnBidColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastFontOnBidColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastOnBidColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.LastFontOnUpColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastBracketOnUpColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastOnUpColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            this.LastBracketOnDownColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastFontOnDownColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            this.LastOnDownColor = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            #endregion
        }

        /// <summary>
        /// Chooses the font brush, cell brush, bracket pen and item type for one row. When spread
        /// highlighting is supported and shown, a spread row takes only the spread colors.
        /// Otherwise best bid wins over best ask. A visible last trade then sets the type to Last
        /// and overrides whichever colors it has set. Unset colors leave the brushes null.
        /// </summary>
        protected Scalp.DomUpdateParam PopulateUpdateParam(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemBase point)
        {
            Brush fontBrush = null;
            Brush brush = null;
            // Default pen, returned even for rows that are not the last trade. Only the side or
            // direction branches below replace it.
            Pen bracketPen = this.LastBracketColor.Pen;
            // Stays Empty for spread rows and for rows with no enabled highlight, so the caller
            // can tell them apart from bid, ask and last rows.
            Scalp.ScalpItemType itemType = Scalp.ScalpItemType.Empty;

            // If spread highlighting is off or not shown, a spread row is not excluded. It falls
            // through to the additional-type checks below like any other row.
            if (IsSupportedHighlightingSpread && ShowSpread && point.Type == TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemType.Spread)
            {
                // Font and back are tested separately, so a spread row can get only a font color,
                // only a back fill, or neither.
                if (this.SpreadFontColor.Color != Color.Empty)
                    fontBrush = this.SpreadFontColor.Brush;
                if (this.SpreadColor.Color != Color.Empty)
                    brush = this.SpreadColor.Brush;
            }
            else if (point.AdditionalType != TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemAdditionalType.None)
            {
                // AdditionalType is a flag set, so one row can be best bid, best ask and last at
                // once. containsLast already folds in the LastVisible switch, so a hidden last
                // trade never reaches the branch below.
                bool containBestBid = point.AdditionalType.HasFlag(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemAdditionalType.BestBid);
                bool containBestAsk = point.AdditionalType.HasFlag(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemAdditionalType.BestAsk);
                bool containsLast = point.AdditionalType.HasFlag(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemAdditionalType.Last) && LastVisible;

                // Because of the else-if, a row flagged as both best bid and best ask takes only
                // the bid colors and type. Ask is tried only when bid highlighting does not apply.
                if (IsSupportedHighlightingBestBid && containBestBid && ShowBidLevel)
                {
                    if (this.BestBidFontColor.Color != Color.Empty)
                        fontBrush = this.BestBidFontColor.Brush;
                    if (this.BestBidCellColor.Color != Color.Empty)
                        brush = this.BestBidCellColor.Brush;

                    itemType = Scalp.ScalpItemType.BestBid;
                }
                else if (IsSupportedHighlightingBestAsk && containBestAsk && ShowAskLevel)
                {
                    if (this.BestAskFontColor.Color != Color.Empty)
                        fontBrush = this.BestAskFontColor.Brush;
                    if (this.BestAskCellColor.Color != Color.Empty)
                        brush = this.BestAskCellColor.Brush;

                    itemType = Scalp.ScalpItemType.BestAsk;
                }

                // Runs after the bid/ask step so it can override it. Example: row flagged
                // BestBid|Last, ShowBidLevel on, Default mode, LastFontColor and LastColor empty.
                // fontBrush and brush keep the best-bid brushes, itemType becomes Last, and the
                // pen stays LastBracketColor.
                if (IsSupportedHighlightingLastTrade && containsLast)
                {
                    Brush fontBrushNew = null;
                    Brush brushNew = null;
                    itemType = Scalp.ScalpItemType.Last;
                    // Default has no case here; it relies only on the plain last-trade colors
                    // applied after the switch.
                    switch (LastTradeColoringType)
                    {
                        case RendererView.Scalper.LastTradeColoringType.OnSideType:
                            // Ask is tested first, so a last trade on a row flagged both bid and
                            // ask takes the ask colors and pen. A row that is neither keeps the
                            // default pen and gets only the plain fallback colors.
                            if (containBestAsk)
                            {
                                if (this.LastFontOnAskColor.Color != Color.Empty)
                                    fontBrushNew = this.LastFontOnAskColor.Brush;
                                if (this.LastOnAskColor.Color != Color.Empty)
                                    brushNew = this.LastOnAskColor.Brush;

                                bracketPen = this.LastBracketOnAskColor.Pen;
                            }
                            else if (containBestBid)
                            {
                                if (this.LastFontOnBidColor.Color != Color.Empty)
                                    fontBrushNew = this.LastFontOnBidColor.Brush;
                                if (this.LastOnBidColor.Color != Color.Empty)
                                    brushNew = this.LastOnBidColor.Brush;

                                bracketPen = this.LastBracketOnBidColor.Pen;
                            }
                            break;
                        case RendererView.Scalper.LastTradeColoringType.OnPriceChangeType:
                            // The direction comes from the model, not from the row, so every
                            // last-trade row uses the same one. Any direction other than Down or
                            // Up keeps the default pen and leaves both new brushes null.
                            if (this.dataModel.CurrentPriceDirection == TradingPlatform.PresentationLayer.Renderers.LadderView.TradePriceDirection.Down)
                            {
                                if (this.LastFontOnDownColor.Color != Color.Empty)
                                    fontBrushNew = this.LastFontOnDownColor.Brush;
                                if (this.LastOnDownColor.Color != Color.Empty)
                                    brushNew = this.LastOnDownColor.Brush;

                                bracketPen = this.LastBracketOnDownColor.Pen;
                            }
                            else if (this.dataModel.CurrentPriceDirection == TradingPlatform.PresentationLayer.Renderers.LadderView.TradePriceDirection.Up)
                            {
                                if (this.LastFontOnUpColor.Color != Color.Empty)
                                    fontBrushNew = this.LastFontOnUpColor.Brush;
                                if (this.LastOnUpColor.Color != Color.Empty)
                                    brushNew = this.LastOnUpColor.Brush;

                                bracketPen = this.LastBracketOnUpColor.Pen;
                            }
                            break;
                    }
                    // Mode-specific colors win; otherwise the plain last-trade color applies if
                    // set. If both are empty, the brush chosen earlier, such as a best-bid brush,
                    // survives.
                    if (fontBrushNew != null)
                        fontBrush = fontBrushNew;
                    else if (this.LastFontColor.Color != Color.Empty)
                        fontBrush = this.LastFontColor.Brush;
                    if (brushNew != null)
                        brush = brushNew;
                    else if (this.LastColor.Color != Color.Empty)
                        brush = this.LastColor.Brush;
                }
            }
            return new Scalp.DomUpdateParam(itemType, fontBrush, brush, bracketPen);
        }

        /// <summary>
        /// Fills the cell's back panel with cellBrush according to BackPanelMode, and does nothing
        /// at all when the mode is None. cellRect is passed by ref: a volume bar shrinks it to the
        /// bar and an unlisted mode turns it into Rectangle.Empty, and the caller sees that change.
        /// </summary>
        protected void DrawHighlight(Graphics graphics, double value, double maxValue, double minValue, Brush cellBrush,
            ref Rectangle cellRect)
        {
            if (BackPanelMode != RendererView.Scalper.BackPanelMode.None)
            {
                switch (this.BackPanelMode)
                {
                    case RendererView.Scalper.BackPanelMode.VolumeBar:
                        // The width is value over maxValue times the cell width, truncated to int.
                        // Example: value 50, maxValue 200, cell width 100 gives 25 pixels.
                        // RightToLeft then starts the bar at x = Right - 25; otherwise it starts
                        // at Left.
                        int width = (int)(value / maxValue * cellRect.Width);
                        Rectangle rect = this.BarStartPosition == RendererView.Scalper.BarStartPosition.RightToLeft ?
                            new Rectangle(cellRect.Right - width, cellRect.Y, width, cellRect.Height) :
                            new Rectangle(cellRect.Left, cellRect.Y, width, cellRect.Height);
                        // From here on the caller's rectangle covers only the bar, not the whole
                        // cell.
                        cellRect = rect;
                        break;
                    case RendererView.Scalper.BackPanelMode.FullCell:
                        break;
                    default:
                        // Any other mode leaves an empty rectangle, so the fill below paints
                        // nothing.
                        cellRect = Rectangle.Empty;
                        break;
                }
                // Value visualisation keeps the brush's RGB and scales only its alpha. It expects
                // a SolidBrush, because the cast below fails for any other brush type.
                if (this.InitialColorMode == RendererView.Scalper.InitialColorMode.ValueVisualisation && cellBrush != null)
                {
                    var initialColor = ((SolidBrush)cellBrush).Color;
                    if (maxValue != minValue)
                    {
                        // Alpha grows with value over the min-max range and is capped at 140.
                        // Example: value 30, minValue 40, maxValue 100 gives 140 * 30 / 60 = 70.
                        // When maxValue equals minValue this step is skipped, and the original
                        // brush is used at its full color.
                        int alpha = (int)(140.0 * (value / (maxValue - minValue)));
                        alpha = (alpha) < 140 ? alpha : 140;
                        cellBrush = new SolidBrush(Color.FromArgb(alpha, initialColor));
                    }
                }

                // A null brush, such as a cell color left disabled by PopulateUpdateParam, draws
                // nothing.
                if (cellBrush != null)
                    graphics.FillRectangle(cellBrush, cellRect);
            }
        }

        /// <summary>
        /// Draws a left and a right bracket inside rect, using the given pen plus the theme shadow
        /// pen. It draws only when both brackets and last-trade handling are on; the caller decides
        /// which row is the last trade and passes its pen.
        /// </summary>
        protected void DrawBrackets(Graphics graphics, Rectangle rect, Pen bracketPen)
        {
            if (ShowBrackets && LastVisible)
            {
                DrawBrackets(graphics, bracketPen, this.LastBracketShadowColor.Pen, rect);
                // false draws the mirrored right-hand bracket at the same height.
                DrawBrackets(graphics, bracketPen, this.LastBracketShadowColor.Pen, rect, false);
            }
        }

        /// <summary>
        /// Draw brackets of cell.
        /// </summary>
        private void DrawBrackets(Graphics graphics, Pen pen1, Pen pen2, Rectangle rect, bool isLeft = true)
        {
            // The bracket is an open four-point shape one pixel in from the cell edge, with arms
            // reaching four pixels inward. isLeft mirrors every x offset between rect.X and
            // rect.Right. Example: rect.X 10 gives x values 15, 11, 11, 15.
            graphics.DrawLines(pen1, new[] {new PointF(isLeft ? rect.X + 5 : rect.Right - 5, rect.Y + 1),
                    new PointF(isLeft ? rect.X + 1 : rect.Right - 1, rect.Y + 1),
                    new PointF(isLeft ? rect.X + 1 : rect.Right - 1, rect.Bottom -1),
                    new PointF(isLeft ? rect.X + 5 : rect.Right - 5, rect.Bottom - 1) });

            // The shadow runs one pixel inside the bracket, with arms at y+2 and Bottom-2 and the
            // upright at x+2. It closes with short ticks at x+6 that reach the cell's top and
            // bottom, outlining the bracket against the cell fill.
            graphics.DrawLines(pen2, new[] {new PointF(isLeft ? rect.X + 6 : rect.Right - 6, rect.Y),
                    new PointF(isLeft ? rect.X + 6 : rect.Right - 6, rect.Y + 2),
                    new PointF(isLeft ? rect.X + 2 : rect.Right - 2, rect.Y + 2),
                    new PointF(isLeft ? rect.X + 2 : rect.Right - 2, rect.Bottom - 2),
                    new PointF(isLeft ? rect.X + 6 : rect.Right - 6, rect.Bottom - 2),
                    new PointF(isLeft ? rect.X + 6 : rect.Right - 6, rect.Bottom) });
        }

        /// <summary>
        /// The getter builds setting items from the current fields on top of the base list, and the
        /// setter reads them back by name. Item names are the keys shared by both sides, so
        /// renaming one on only one side stops that value from loading without any error.
        /// </summary>
        public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                // Items are appended to the list returned by the base getter, so base items come
                // first.
                var settings = base.Settings;

                if (IsSupportedValueVisualisationSettings)
                {
                    var visualisationGroup = new SettingItemSeparatorGroup(string.Empty, 200);

                    // These select values are cast to and from BackPanelMode: 0 None, 1 Solid, 2
                    // Volume bar. The list order differs from the value order.
                    var backPanelModes = new List<SelectItem>
                    {
                        new SelectItem("None", 0) { Text = loc._("None", null, "Scalper") },
                        new SelectItem("Volume bar", 2) { Text = loc._("Volume bar", null, "Scalper") },
                        new SelectItem("Solid", 1) { Text = loc._("Solid fill", null, "Scalper") }
                    };
                    // The current choice is looked up by the integer value of BackPanelMode, not
                    // by position in the list.
                    settings.Add(new SettingItemSelectorLocalized("Back panel mode", backPanelModes.GetItemByValue((int)this.BackPanelMode), backPanelModes, 210)
                    {
                        Text = loc._("Back panel", null, "Scalper"),
                        SeparatorGroup = visualisationGroup
                    });

                    var barStartPositions = new List<SelectItem>
                    {
                        new SelectItem("Left to right", 0) { Text = loc._("Left to right", null, "Scalper") },
                        new SelectItem("Right to left", 1) { Text = loc._("Right to left", null, "Scalper") }
                    };
                    // Shown only while Back panel mode holds value 2 (Volume bar); DrawHighlight
                    // reads BarStartPosition only in its volume-bar case.
                    settings.Add(new SettingItemSelectorLocalized("Bar start position", barStartPositions.GetItemByValue((int)this.BarStartPosition), barStartPositions, 211)
                    {
                        Text = loc._("Bar start position", null, "Scalper"),
                        SeparatorGroup = visualisationGroup,
                        Relation = new SettingItemRelationVisibility("Back panel mode", backPanelModes.First(item => (int)item.Value == 2)),
                        SortIndex = 212
                    });

                    var initialColorModes = new List<SelectItem>
                    {
                        new SelectItem("Solid", 0) { Text = loc._("Solid", null, "Scalper") },
                        new SelectItem("Value visualisation", 1) { Text = loc._("Value visualisation", null, "Scalper") }
                    };
                    // Shown for values 2 and 1 (Volume bar and Solid), and hidden when the back
                    // panel is None.
                    settings.Add(new SettingItemSelectorLocalized("Initial color mode", initialColorModes.GetItemByValue((int)this.InitialColorMode), initialColorModes, 212)
                    {
                        Text = loc._("Initial color", null, "Scalper"),
                        SeparatorGroup = visualisationGroup,
                        Relation = new SettingItemRelationVisibility("Back panel mode",
                            backPanelModes.First(item => (int)item.Value == 2),
                            backPanelModes.First(item => (int)item.Value == 1))
                    });
                }

                // The group header takes 1000, and each item below takes the next index, so
                // display order follows the order of the Add calls.
                int sortIndex = 1000;
                var highlightGroup = new SettingItemSeparatorGroup(loc._("Highlighting", null, "Scalper"), sortIndex++);

                if (IsSupportedHighlightingBestBid)
                {
                    // Color1 is the font color and Color2 the cell back color, matching how the
                    // setter unpacks the pair. The checkbox state is what the setter stores in
                    // ShowBidLevel.
                    settings.Add(new SettingItemPairColor("Highlight Best bid", new PairColor(this.BestBidFontColor.Color, this.BestBidCellColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), sortIndex++)
                    {
                        Text = loc._("Best bid", null, "Scalper"),
                        SeparatorGroup = highlightGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        WithCheckBox = true,
                        Checked = ShowBidLevel
                    });
                }
                if (IsSupportedHighlightingBestAsk)
                {
                    settings.Add(new SettingItemPairColor("Highlight Best ask", new PairColor(this.BestAskFontColor.Color, this.BestAskCellColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), sortIndex++)
                    {
                        Text = loc._("Best ask", null, "Scalper"),
                        SeparatorGroup = highlightGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        WithCheckBox = true,
                        Checked = ShowAskLevel
                    });
                }
                if (IsSupportedHighlightingSpread)
                {
                    settings.Add(new SettingItemPairColor("Highlight Spread", new PairColor(this.SpreadFontColor.Color, this.SpreadColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), sortIndex++)
                    {
                        Text = loc._("Spread", null, "Scalper"),
                        SeparatorGroup = highlightGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        WithCheckBox = true,
                        Checked = ShowSpread
                    });
                }

                // All last-trade items are built only when the capability is on. Their names are
                // the keys the setter looks for.
                if (IsSupportedHighlightingLastTrade)
                {
                    // Shared condition: both switches true. The bracket relations below copy this
                    // dictionary before adding their mode entry, so bracketVisibility keeps only
                    // these two entries.
                    var lastAndBrackets = new Dictionary<string, IEnumerable<object>>
                    {
                        ["Work with last trade"] = new List<object> { true },
                        ["Show brackets"] = new List<object> { true }
                    };
                    // Enables an item only while "Work with last trade" is true.
                    var lastEnabled = new SettingItemRelationEnability("Work with last trade", true);
                    var bracketVisibility = new SettingItemRelationVisibility(lastAndBrackets)
                    {
                        MultipleRelationCondition = MultipleRelationCondition.And
                    };
                    // Shown when last trade is on and Colouring mode holds value 1 (On side); And
                    // requires both entries to match.
                    var onSideVisibility = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                    {
                        ["Work with last trade"] = new List<object> { true },
                        ["Colouring mode"] = new List<object> { new SelectItem("Mode", 1) }
                    })
                    {
                        MultipleRelationCondition = MultipleRelationCondition.And
                    };
                    // Same as the on-side condition but also requires Show brackets, so the side
                    // bracket colors appear only when brackets are drawn.
                    var onSideBracketVisibility = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>(lastAndBrackets)
                    {
                        ["Colouring mode"] = new List<object> { new SelectItem("Mode", 1) }
                    })
                    {
                        MultipleRelationCondition = MultipleRelationCondition.And
                    };
                    // Shown when last trade is on and Colouring mode holds value 2 (On price
                    // change).
                    var onPriceChangeVisibility = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                    {
                        ["Work with last trade"] = new List<object> { true },
                        ["Colouring mode"] = new List<object> { new SelectItem("Mode", 2) }
                    })
                    {
                        MultipleRelationCondition = MultipleRelationCondition.And
                    };
                    var onPriceChangeBracketVisibility = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>(lastAndBrackets)
                    {
                        ["Colouring mode"] = new List<object> { new SelectItem("Mode", 2) }
                    })
                    {
                        MultipleRelationCondition = MultipleRelationCondition.And
                    };

                    // ItemsEnabilitySettingName ties the group's items to the "Work with last
                    // trade" boolean.
                    var lastTradeGroup = new SettingItemSeparatorGroup(loc._("Last trade", null, "Scalper"), sortIndex++)
                    {
                        ItemsEnabilitySettingName = "Work with last trade"
                    };

                    // Stored into LastVisible by the setter; PopulateUpdateParam and DrawBrackets
                    // both check it.
                    settings.Add(new SettingItemBoolean("Work with last trade", LastVisible, sortIndex++)
                    {
                        Text = loc._("Work with last trade", null, "Scalper"),
                        SeparatorGroup = lastTradeGroup
                    });
                    // The current value is a SelectItem carrying the enum's integer. The list
                    // values 0, 1 and 2 are cast back to LastTradeColoringType by the setter.
                    settings.Add(new SettingItemSelectorLocalized("Colouring mode", new SelectItem("Mode", (int)this.LastTradeColoringType), new List<SelectItem>
                    {
                        new SelectItem(loc._("Default", null, "Scalper"), 0),
                        new SelectItem(loc._("On side", null, "Scalper"), 1),
                        new SelectItem(loc._("On price change", null, "Scalper"), 2)
                    }, 0)
                    {
                        Text = loc._("Colouring mode", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = lastEnabled
                    });
                    settings.Add(new SettingItemBoolean("Show brackets", ShowBrackets, sortIndex++)
                    {
                        Text = loc._("Show brackets", null, "Scalper"),
                        SeparatorGroup = lastTradeGroup,
                        Relation = lastEnabled
                    });
                    // Each name joins a label with a field name, for example "Bracket on ask" +
                    // "LastBracketOnAskColor". The setter builds the same strings, so both must
                    // change together.
                    settings.Add(new SettingItemColor("Bracket on ask" + nameof(this.LastBracketOnAskColor), this.LastBracketOnAskColor.Color, 0)
                    {
                        Text = loc._("Bracket on ask", null, "Scalper"),
                        ColorText = loc._("Color", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = onSideBracketVisibility
                    });
                    // This pair holds the font and back colors used on the ask side, yet its name
                    // is built from the bracket field's name. The setter matches that exact
                    // string.
                    settings.Add(new SettingItemPairColor("On Ask" + nameof(this.LastBracketOnAskColor), new PairColor(this.LastFontOnAskColor.Color, this.LastOnAskColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), 0)
                    {
                        Text = loc._("On ask", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = onSideVisibility
                    });
                    settings.Add(new SettingItemColor("Bracket on bid" + nameof(this.LastBracketOnBidColor), this.LastBracketOnBidColor.Color, 0)
                    {
                        Text = loc._("Bracket on bid", null, "Scalper"),
                        ColorText = loc._("Color", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = onSideBracketVisibility
                    });
                    settings.Add(new SettingItemPairColor("On Bid" + nameof(this.LastBracketOnBidColor), new PairColor(this.LastFontOnBidColor.Color, this.LastOnBidColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), 0)
                    {
                        Text = loc._("On bid", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = onSideVisibility
                    });
                    settings.Add(new SettingItemColor("Bracket on up" + nameof(this.LastBracketOnUpColor), this.LastBracketOnUpColor.Color, 0)
                    {
                        Text = loc._("Bracket on up", null, "Scalper"),
                        ColorText = loc._("Color", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = onPriceChangeBracketVisibility
                    });
                    settings.Add(new SettingItemPairColor("On Up" + nameof(this.LastBracketOnUpColor), new PairColor(this.LastFontOnUpColor.Color, this.LastOnUpColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), 0)
                    {
                        Text = loc._("On up", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = onPriceChangeVisibility
                    });
                    settings.Add(new SettingItemColor("Bracket on down" + nameof(this.LastBracketOnDownColor), this.LastBracketOnDownColor.Color, 0)
                    {
                        Text = loc._("Bracket on down", null, "Scalper"),
                        ColorText = loc._("Color", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = onPriceChangeBracketVisibility
                    });
                    settings.Add(new SettingItemPairColor("On Down" + nameof(this.LastBracketOnDownColor), new PairColor(this.LastFontOnDownColor.Color, this.LastOnDownColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), 0)
                    {
                        Text = loc._("On down", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = onPriceChangeVisibility
                    });
                    // The plain bracket color shows whenever last trade and brackets are on, in
                    // every colouring mode, since it is the default pen.
                    settings.Add(new SettingItemColor("Bracket" + nameof(this.LastBracketColor), this.LastBracketColor.Color, 0)
                    {
                        Text = loc._("Bracket", null, "Scalper"),
                        ColorText = loc._("Color", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        Relation = bracketVisibility
                    });
                    // Default-mode font and back colors. The other modes also fall back to them,
                    // so this item is enabled in every mode.
                    settings.Add(new SettingItemPairColor("Font" + nameof(this.LastFontColor), new PairColor(this.LastFontColor.Color, this.LastColor.Color,
                        loc._("Font", null, "Scalper"), loc._("Back", null, "Scalper")), 0)
                    {
                        Text = loc._("Last trade colors", null, "Scalper"),
                        SortIndex = sortIndex++,
                        SeparatorGroup = lastTradeGroup,
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = lastEnabled
                    });
                }

                return settings;
            }

            /// <summary>
            /// Set user controls to settings variables.
            /// </summary>
            set
            {
                // The base applies its own items first; this class then picks out its items by
                // name.
                base.Settings = value;
                // SettingsHolder converts to a name-to-item dictionary. Any name missing from
                // value leaves the matching field unchanged, so a partial list updates only the
                // values it carries.
                var dict = (Dictionary<string, TradingPlatform.BusinessLayer.SettingItem>)new TradingPlatform.BusinessLayer.SettingsHolder(value);

                if (dict.TryGetValue("Back panel mode", out var item))
                {
                    // The selector's value is a SelectItem whose Value is the enum's integer, cast
                    // directly to the enum.
                    this.BackPanelMode = (RendererView.Scalper.BackPanelMode)((TradingPlatform.BusinessLayer.SelectItem)item.Value).Value;
                }
                if (dict.TryGetValue("Initial color mode", out item))
                {
                    this.InitialColorMode = (RendererView.Scalper.InitialColorMode)((TradingPlatform.BusinessLayer.SelectItem)item.Value).Value;
                }
                if (dict.TryGetValue("Bar start position", out item))
                {
                    this.BarStartPosition = (RendererView.Scalper.BarStartPosition)((TradingPlatform.BusinessLayer.SelectItem)item.Value).Value;
                }
                if (dict.TryGetValue("Work with last trade", out item))
                {
                    this.LastVisible = (bool)item.Value;
                }
                if (dict.TryGetValue("Show brackets", out item))
                {
                    this.ShowBrackets = (bool)item.Value;
                }
                // These highlight items are type-checked, so an item of another type under this
                // name is ignored. Color1 goes to the font color, Color2 to the cell color, and
                // the checkbox to the matching Show flag.
                if (dict.TryGetValue("Highlight Spread", out item) && item is TradingPlatform.BusinessLayer.SettingItemPairColor spreadPair)
                {
                    var colors = (PairColor)spreadPair.Value;
                    this.SpreadFontColor.Color = colors.Color1;
                    this.SpreadColor.Color = colors.Color2;
                    this.ShowSpread = spreadPair.Checked;
                }
                if (dict.TryGetValue("Highlight Best ask", out item) && item is TradingPlatform.BusinessLayer.SettingItemPairColor bestAskPair)
                {
                    var colors = (PairColor)bestAskPair.Value;
                    this.BestAskFontColor.Color = colors.Color1;
                    this.BestAskCellColor.Color = colors.Color2;
                    this.ShowAskLevel = bestAskPair.Checked;
                }
                if (dict.TryGetValue("Highlight Best bid", out item) && item is TradingPlatform.BusinessLayer.SettingItemPairColor bestBidPair)
                {
                    var colors = (PairColor)bestBidPair.Value;
                    this.BestBidFontColor.Color = colors.Color1;
                    this.BestBidCellColor.Color = colors.Color2;
                    this.ShowBidLevel = bestBidPair.Checked;
                }

                // Read before the color items below, although none of them depends on it.
                if (dict.TryGetValue("Colouring mode", out item))
                {
                    this.LastTradeColoringType = (RendererView.Scalper.LastTradeColoringType)((TradingPlatform.BusinessLayer.SelectItem)item.Value).Value;
                }

                // The last-trade pairs and colors are cast without a type check, so each of these
                // names must hold a PairColor or a Color value respectively.
                if (dict.TryGetValue("Font" + nameof(this.LastFontColor), out item))
                {
                    var colors = (PairColor)item.Value;
                    this.LastFontColor.Color = colors.Color1;
                    this.LastColor.Color = colors.Color2;
                }
                if (dict.TryGetValue("Bracket" + nameof(this.LastBracketColor), out item))
                {
                    this.LastBracketColor.Color = (Color)item.Value;
                }
                if (dict.TryGetValue("On Ask" + nameof(this.LastBracketOnAskColor), out item))
                {
                    var colors = (PairColor)item.Value;
                    this.LastFontOnAskColor.Color = colors.Color1;
                    this.LastOnAskColor.Color = colors.Color2;
                }
                if (dict.TryGetValue("Bracket on ask" + nameof(this.LastBracketOnAskColor), out item))
                {
                    this.LastBracketOnAskColor.Color = (Color)item.Value;
                }
                if (dict.TryGetValue("On Bid" + nameof(this.LastBracketOnBidColor), out item))
                {
                    var colors = (PairColor)item.Value;
                    this.LastFontOnBidColor.Color = colors.Color1;
                    this.LastOnBidColor.Color = colors.Color2;
                }
                if (dict.TryGetValue("Bracket on bid" + nameof(this.LastBracketOnBidColor), out item))
                {
                    this.LastBracketOnBidColor.Color = (Color)item.Value;
                }
                if (dict.TryGetValue("On Down" + nameof(this.LastBracketOnDownColor), out item))
                {
                    var colors = (PairColor)item.Value;
                    this.LastFontOnDownColor.Color = colors.Color1;
                    this.LastOnDownColor.Color = colors.Color2;
                }
                if (dict.TryGetValue("Bracket on down" + nameof(this.LastBracketOnDownColor), out item))
                {
                    this.LastBracketOnDownColor.Color = (Color)item.Value;
                }
                if (dict.TryGetValue("On Up" + nameof(this.LastBracketOnUpColor), out item))
                {
                    var colors = (PairColor)item.Value;
                    this.LastFontOnUpColor.Color = colors.Color1;
                    this.LastOnUpColor.Color = colors.Color2;
                }
                if (dict.TryGetValue("Bracket on up" + nameof(this.LastBracketOnUpColor), out item))
                {
                    this.LastBracketOnUpColor.Color = (Color)item.Value;
                }
            }
        }

        /// <summary>
        /// Resets every color slot to the selected theme, replacing any colors loaded by the
        /// Settings setter; modes and Show flags are untouched. The last-trade font and back colors
        /// become Color.Empty. As a result, a last-trade row keeps any best bid or ask colors and
        /// stands out only through its bracket pen.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Best bid and best ask text uses the secondary back color, drawn over the buy or sell
            // cell color.
            this.BestAskFontColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.BestBidFontColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.BestAskCellColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            this.BestBidCellColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;

            this.SpreadFontColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            this.SpreadColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

            // The shadow pen gets the primary back color, separating the accent bracket from the
            // cell fill.
            this.LastBracketColor.Color = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            this.LastBracketShadowColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            this.LastFontColor.Color = Color.Empty;
            this.LastColor.Color = Color.Empty;
            // Ask and down brackets use the sell color, and bid and up brackets use the buy color.
            this.LastBracketOnAskColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            this.LastFontOnAskColor.Color = Color.Empty;
            this.LastOnAskColor.Color = Color.Empty;
            this.LastBracketOnBidColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
            this.LastFontOnBidColor.Color = Color.Empty;
            this.LastOnBidColor.Color = Color.Empty;
            this.LastBracketOnUpColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
            this.LastFontOnUpColor.Color = Color.Empty;
            this.LastOnUpColor.Color = Color.Empty;
            this.LastBracketOnDownColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            this.LastFontOnDownColor.Color = Color.Empty;
            this.LastOnDownColor.Color = Color.Empty;
        }
        public override void Dispose()
        {
            base.Dispose();
        }
    }
}
