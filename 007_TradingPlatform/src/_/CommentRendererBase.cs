/*
 * Draws a column of price-level comments on the ladder. For each visible row it draws a hover
 * outline if needed and, when the comment collection has an entry for that price, fills the cell
 * and writes the comment text. Style precedence runs from the column defaults, to the comment's
 * own custom style, to the row's cell style. 냣 must bind _commentLines from CommentCache, keyed by
 * symbol, before any comments appear. The Settings getter and setter round-trip the cache, colour
 * and controller settings under matching item names. Visible also drives the comment controller.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    internal abstract class CommentRendererBase : 냤냒
    {
        /// <summary>
        /// The setter caches a SolidBrush, so Draw does not allocate one per row. Assigning the
        /// current value returns early and keeps the existing brush. Color.Empty sets the brush to
        /// null, and Draw then falls back to 넌(0).
        /// </summary>
        public Color CommentTextColor
        {
            get => _commentTextColor;
            set
            {
                if (_commentTextColor == value)
                    return;

                _commentTextColor = value;
                if(value.IsEmpty)
                {
                    _commentTextBrush = null;
                    return;
                }

                _commentTextBrush = new SolidBrush(_commentTextColor);
            }
        }
        private Color _commentTextColor;

        /// <summary>
        /// Color.Empty leaves _commentBackBrush null, so Draw fills no background unless the
        /// comment or the row style supplies a brush.
        /// </summary>
        public Color CommentBackColor
        {
            get => _commentBackColor;
            set
            {
                if (_commentBackColor == value)
                    return;

                _commentBackColor = value;

                if (value.IsEmpty)
                {
                    _commentBackBrush = null;
                    return;
                }

                _commentBackBrush = new SolidBrush(_commentBackColor);
            }
        }
        private Color _commentBackColor;

        /// <summary>
        /// There is no equality check here: every assignment builds the pen that Draw uses to
        /// outline the hovered row.
        /// </summary>
        public Color HoverRectColor
        {
            get => _hoverRectColor;
            set
            {
                _hoverRectColor = value;
                _hoverRectPen = new Pen(value);
            }
        }
        private Color _hoverRectColor;

        /// <summary>
        /// Draw compares this with each row price using exact equality, and only when
        /// _highlightHover is set.
        /// </summary>
        public double MouseOnPrice { get => _mouseOnPrice; protected set => _mouseOnPrice = value; }
        private double _mouseOnPrice;


        /// <summary>
        /// Enabling or disabling the comment controller together with visibility keeps the two in
        /// step.
        /// </summary>
        public override bool Visible
        {
            get => base.Visible;
            set
            {
                _commentController.Enabled = value;
                base.Visible = value;
            }
        }

        protected Brush _commentTextBrush;
        protected Brush _commentBackBrush;
        private Pen _hoverRectPen;

        /// <summary>
        /// This is not assigned in this class, yet Visible and the Settings getter dereference it
        /// without a null check, so a derived constructor sets it.
        /// </summary>
        protected 난.난넇 _commentController;
        /// <summary>
        /// When this is false, the Settings getter leaves out the cache settings group.
        /// </summary>
        protected bool _showCacheSettings;
        protected bool _highlightHover;
        protected bool _isInteractive;
        protected 너.ScalperCommentCache CommentCache { get => _commentCache; private set => _commentCache = value; }
        private 너.ScalperCommentCache _commentCache;
        /// <summary>
        /// This is null until 냣 runs with a symbol, and Draw then shows no comments.
        /// </summary>
        protected 너.ScalperSymbolComments _commentLines;

        /// <summary>
        /// Columns start centred, with no total row and no hover highlight. Derived classes turn
        /// features on after this runs.
        /// </summary>
        public CommentRendererBase(ScalperGeneralSettings generalSettings, Level2ModelBase level2DataModel, IModifierKeys modifierKeys) : base(generalSettings, level2DataModel, modifierKeys)
        {
            ContentAligment = NativeAlignment.Center;
            AllowCustomizeForeColor = false;

            CommentCache = new 너.ScalperCommentCache();
            EnabledTotal = false;
            IsSupportedUseHeaderLikeTotal = false;
            _showCacheSettings = true;
            _highlightHover = false;
            _isInteractive = true;
            IsSupportedValueVisualisationSettings = false;
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            // base.Draw still runs first. Without a model, or while hidden, no rows are drawn.
            if (낒날넎 == null || !base.Visible)
            {
                return;
            }

            // Row i starts at Rectangle.Y + i × Tick_HeightPixel. For example, with 18-pixel ticks
            // row 3 starts 54 pixels down.
            var cellHeight = 낒날넎.Tick_HeightPixel;
            var cellRect = new Rectangle { X = Rectangle.X, Height = cellHeight, Width = Rectangle.Width };

            // This is inset one pixel on every side, used for the hover outline. A 100×18 cell
            // gives a 98×16 rectangle offset by (1,1).
            var backgroundRect = new Rectangle { X = cellRect.X + 1, Height = cellRect.Height - 2, Width = cellRect.Width - 2 };


            for (int i = 0; i < 낒날넎.Items.Count; i++)
            {
                var price = 낒날넎.Items[i].Price;

                var y = Rectangle.Y + (i * 낒날넎.Tick_HeightPixel);
                cellRect.Y = y;
                backgroundRect.Y = y + 1;

                // The font and brush are reset for every row, because an earlier row's comment or
                // style may have replaced them.
                var font = ContentFont ?? 낒넑낤.MainTextFont;
                var foreBrush = _commentTextBrush ?? 넌(0);

                // MouseOnPrice is double.MinValue when the pointer is outside the column, so it
                // matches no row.
                if (_highlightHover && price == MouseOnPrice)
                {
                    gr.DrawRectangle(_hoverRectPen, backgroundRect);
                }

                global::너.ScalperComment line = null;
                // A row without a comment gets at most the hover outline; nothing else is drawn
                // for it.
                var isExist = _commentLines != null && _commentLines.낿(price, true, out line);
                if (isExist)
                {
                    // Only the non-null parts of a comment's custom style replace the defaults, so
                    // a style with just a font keeps the column colours.
                    var backBrush = _commentBackBrush;

                    if (line.UseCustomStyle)
                    {
                        if (line.Font != null)
                            font = line.Font;
                        if (line.TextBrush != null)
                            foreBrush = line.TextBrush;
                        if (line.BackBrush != null)
                            backBrush = line.BackBrush;
                    }

                    var counselLine = 낒(낒날넎.Items[i]);
                    // A row style whose Type is not All overrides both the comment style and the
                    // defaults, again only for its non-null brushes.
                    if (counselLine.Type != global::너.CellStyleType.All)
                    {
                        if (counselLine.CellBrush != null)
                            backBrush = counselLine.CellBrush;
                        if(counselLine.FontBrush != null)
                            foreBrush = counselLine.FontBrush;
                    }

                    // The fill covers the full cell, not the inset hover rectangle, and is skipped
                    // when no brush was resolved.
                    if (backBrush != null)
                    {
                        gr.FillRectangle(backBrush, cellRect);
                    }

                    var textRect = cellRect;
                    // The text starts two pixels in from the cell's left edge; 낒낻냷 is the
                    // StringFormat passed to DrawString.
                    textRect.X += 2;

                    gr.DrawString(line.Comment, font, foreBrush, textRect, 낒낻냷);

                    // The bracket is drawn after the text, so it lies on top of it.
                    if (counselLine.Type == global::너.CellStyleType.Bracket && counselLine.BracketPen != null)
                    {
                        낿(gr, cellRect, counselLine.BracketPen);
                    }
                }
            }
        }

        public override IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
        {
            return null;
        }

        /// <summary>
        /// Both comment colours are reset to Empty, which drops their brushes so drawing uses the
        /// fallbacks. The hover pen is rebuilt from the selected theme's accent hover colour.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            CommentTextColor = Color.Empty;
            CommentBackColor = Color.Empty;
            HoverRectColor = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // The colour item reuses the separator group of the first base item that has one,
                // so it shows in the same section.
                var separatorGroup = settings?.FirstOrDefault(a => a.SeparatorGroup != null)?.SeparatorGroup;


                if (_showCacheSettings)
                {
                    settings.Add(new SettingItemGroup(
                        g.qf.날냑(),
                        CommentCache.Settings,
                        0));
                }

                // Both colours may be disabled in the editor. The setter reads this item back by
                // the same name.
                settings.Add(new SettingItemPairColor(
                    g.qf.날나(),
                    new PairColor(
                        CommentTextColor,
                        CommentBackColor,
                        loc.@_(g.qf.냔(), null, g.qf.날넍()),
                        loc.@_(g.qf.냦(), null, g.qf.날넍())
                        ),
                    150)
                {
                    Text = loc.@_(g.qf.날냅(), null, g.qf.날넍()),
                    AllowDisableColor1 = true,
                    AllowDisableColor2 = true,
                    SeparatorGroup = separatorGroup,
                });
                // The controller's settings are moved into a new separator group. For group items
                // the children are reassigned, not the group itself.
                var separatorGroup2 = new SettingItemSeparatorGroup(
                    g.qf.날낞(),
                    100);

                var basicSettings = _commentController.Settings;
                foreach (var item in basicSettings)
                {
                    if (item.Type == SettingItemType.Group)
                    {
                        var reItem = item as SettingItemGroup;
                        foreach (var subItem in reItem.Value as IList<SettingItem>)
                        {
                            subItem.SeparatorGroup = separatorGroup2;
                        }
                        continue;
                    }

                    item.SeparatorGroup = separatorGroup2;
                }

                var basicSettingsGroup = new SettingItemGroup(g.qf.날낮(), basicSettings, 0);
                settings.Add(basicSettingsGroup);

                return settings;
            }

            set
            {
                // Each part is looked up by the name the getter used. A missing item, or one of
                // the wrong type, is skipped and the current value is kept.
                base.Settings = value;

                var groupCacheLine = value.GetItemByName(g.qf.날냑()) as SettingItemGroup;
                if (groupCacheLine != null)
                {
                    if (groupCacheLine.Value is IList<SettingItem> valueCahce)
                    {
                        CommentCache.Settings = valueCahce;
                    }
                }

                var bigFontPriceItem = value.GetItemByName(g.qf.날나()) as SettingItemPairColor;
                if (bigFontPriceItem != null)
                {
                    if (bigFontPriceItem.Value is PairColor valueSelfColor)
                    {
                        CommentTextColor = valueSelfColor.Color1;
                        CommentBackColor = valueSelfColor.Color2;
                    }
                }

                var basicSettingsGroup = value.GetItemByName(g.qf.날낮()) as SettingItemGroup;
                if (basicSettingsGroup != null)
                {
                    if (basicSettingsGroup.Value is IList<SettingItem> valueBasic)
                    {
                        _commentController.Settings = valueBasic;
                    }
                }
            }
        }

        /// <summary>
        /// On first use a comment collection is created for the symbol and stored in CommentCache,
        /// so later calls for the same symbol share it. Without a symbol the previous _commentLines
        /// is kept.
        /// </summary>
        public virtual void 냣()
        {
            if (낒날넎?.Symbol == null)
                return;

            if (!CommentCache.CacheBySymbol.TryGetValue(낒날넎.Symbol, out var comments))
            {
                CommentCache.CacheBySymbol[낒날넎.Symbol] = comments = new 너.ScalperSymbolComments(낒날넎.Symbol);
            }

            _commentLines = comments;
            _commentLines.낿(낒냁낫);
        }

        public override IEnumerable<NativeMenuItem> 냭()
        {
            // A null base list becomes empty. The controller's items follow a separator only when
            // a controller exists.
            var items = base.냭()?.ToList() ?? [];
            if (_commentController != null)
            {
                items.Add(new NativeMenuSeparator());
                items.AddRange(_commentController.낰());
            }

            return items;
        }

        /// <summary>
        /// The |= can only set the pause, never clear it; the pause is cleared in
        /// ProcessMouseLeave.
        /// </summary>
        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            ((DOMDataModelBase)낒날넎).PauseScrollAnimation |= Rectangle.Contains(e.Location);

            return base.ProcessMouseMove(e);
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            ((DOMDataModelBase)낒날넎).PauseScrollAnimation = false;
            return base.ProcessMouseLeave(e);
        }

        /// <summary>
        /// The controller and the cache are disposed before the base.
        /// </summary>
        public override void Dispose()
        {
            _commentController?.Dispose();

            CommentCache?.Dispose();

            base.Dispose();
        }
    }
}
