/*
 * Abstract lookup toolbar item drawn as a box with an optional icon, main text, dimmer connection
 * name text and a narrow three-dot button on the right. Setting SelectedObject caches the
 * connection name only while that connection is connected, requests a redraw and raises
 * ValueChanged. CalcClientRectangle splits the item into mainRectangle and buttonRectangle, and
 * Draw, ProcessMouseClick and ProcessMouseMove all rely on that split, so layout must run first.
 * The constructor sets sizes, fonts and fallback colours and then applies the current theme.
 * Subclasses provide the text, icon, connection-name visibility, click action and context menu
 * items.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public abstract class ToolBarRendererBaseLookupItem : ToolBarRendererButtonItem
    {
        #region Private constants
        /// <summary>
        /// Pixel width of the right-hand button area, taken off the item width: with the default
        /// Width of 195 the main area is 180 pixels wide and the button starts at X + 180.
        /// </summary>
        private const int buttonWidth = 15;
        #endregion

        #region Private variables
        private BusinessObject _selectedObject;
        private string _cachedConnectionName;
        private IPlugin _owner;
        private Color _foreColor;
        private SolidBrush _fontBrush;
        private Color _foreColorDisabled;
        private SolidBrush _fontBrushDisabled;
        private Color _foreColorSecondary;
        private SolidBrush _fontBrushSecondary;
        private Brush _buttonGlyphBrush;
        /// <summary>
        /// Shared by every instance and created once in the static constructor.
        /// </summary>
        private static StringFormat _sf;
        private Font _fontSecondary;
        /// <summary>
        /// Both rectangles are zero-sized until CalcClientRectangle runs, so clicks and hover tests
        /// hit nothing before the first layout.
        /// </summary>
        protected Rectangle mainRectangle;
        protected Rectangle buttonRectangle;
        /// <summary>
        /// Chooses the accent brush over the secondary brush for the button glyph in Draw.
        /// </summary>
        private bool _mouseAtButton;
        #endregion

        #region Public properties
        public BusinessObject SelectedObject
        {
            get => _selectedObject;
            set
            {
                _selectedObject = value;
                if (_selectedObject != null)
                {
                    // The name is cached when the selection is assigned; nothing in this class
                    // refreshes it if the connection's state changes later.
                    var connection = Core.Instance.Connections[SelectedObject.ConnectionId];
                    CachedConnectionName = connection != null && connection.State == ConnectionState.Connected
                        ? connection.Name
                        : null;
                }
                else
                {
                    CachedConnectionName = null;
                }

                parentToolbar?.BGisDirty();
                // Raised on every assignment, including null and an unchanged value.
                ValueChanged?.Invoke();
            }
        }

        protected virtual string CachedConnectionName 
        {
            get => _cachedConnectionName;
            // The private setter means only the SelectedObject setter writes the cache, while
            // subclasses can still override what the getter returns.
            private set => _cachedConnectionName = value;
        }
        
        protected virtual string MainText => string.Empty;
        protected virtual bool HaveIcon => false;
        protected virtual string Icon => string.Empty;

        public IPlugin Owner
        {
            get => _owner;
            set => _owner = value;
        }

        private Color ForeColor
        {
            get => _foreColor;
            set
            {
                _foreColor = value;
                // Each colour change builds a matching brush, so Draw always has a brush for the
                // current colour.
                _fontBrush = new SolidBrush(_foreColor);
            }
        }

        private Color ForeColorDisabled
        {
            get => _foreColorDisabled;
            set
            {
                _foreColorDisabled = value;
                _fontBrushDisabled = new SolidBrush(_foreColorDisabled);
            }
        }

        private Color ForeColorSecondary
        {
            get => _foreColorSecondary;
            set
            {
                _foreColorSecondary = value;
                _fontBrushSecondary = new SolidBrush(_foreColorSecondary);
            }
        }
        #endregion

        #region .ctor
        /// <summary>
        /// Near and Center alignment make each DrawString call below start at its x and centre the
        /// text vertically on the y value given.
        /// </summary>
        static ToolBarRendererBaseLookupItem()
        {
            _sf = new StringFormat();
            _sf.Alignment = StringAlignment.Near;
            _sf.LineAlignment = StringAlignment.Center;
        }

        private Font FontSecondary 
        {
            get => _fontSecondary;
            set => _fontSecondary = value;
        }

        /// <inheritdoc />
        public ToolBarRendererBaseLookupItem()
        {
            // Every colour set here is overwritten by OnThemeChanged at the end of this
            // constructor, while the sizes and fonts are kept.
            Width = 195;
            Height = 20;

            Font = Resources.Fonts.UbuntuBold10;
            FontSecondary = Resources.Fonts.UbuntuRegular7;

            BackGroundColorNormalState = Color.FromArgb(19, 30, 40);
            BackGroundColorHoverState = Color.FromArgb(19, 30, 40);
            BackGroundColorActiveHoverState = Color.FromArgb(19, 30, 40);
            BackGroundColorDisabled = Color.FromArgb(28, 38, 47);

            BorderColorActiveHoverState = Color.FromArgb(0, 86, 108);

            ForeColor = Color.FromArgb(186, 199, 215);
            ForeColorDisabled = Color.FromArgb(83, 92, 101);
            ForeColorSecondary = Color.FromArgb(83, 92, 101);

            // Because this is a virtual call, any subclass override runs before that subclass's
            // own constructor body.
            OnThemeChanged();
        }
        #endregion

        #region Events
        public event Action ValueChanged;
        #endregion

        #region Overrides of ToolBarRendererBaseItem
        /// <summary>
        /// The height is always fixed at 20 rather than taken from Height. For example, x = 100, y
        /// = 5 and Width 195 give mainRectangle (100, 5, 180, 20) and buttonRectangle (280, 5, 15,
        /// 20).
        /// </summary>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            ClientRectangle.X = x;
            ClientRectangle.Y = y;
            ClientRectangle.Width = Width;
            ClientRectangle.Height = 20;

            mainRectangle = ClientRectangle;
            mainRectangle.Width -= buttonWidth;

            buttonRectangle = new Rectangle(mainRectangle.Right, mainRectangle.Top, buttonWidth, mainRectangle.Height);
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);
            // The incoming clip is saved so that the finally block can restore it and later items
            // are not drawn under this item's narrower clips.
            var previousClip = gr.ClipBounds;
            var text = MainText;
            try
            {
                var font = _fontBrush;
                if (!Enabled && _fontBrushDisabled != null)
                {
                    font = _fontBrushDisabled;
                }

                // Without an icon the text is indented 4 pixels; with an icon the indent drops to
                // 0 and the measured icon width shifts the text instead.
                var iconWidth = 0;
                var iconPadding = 4;
                if (HaveIcon)
                {
                    var rect = new Rectangle(ClientRectangle.X + 2, ClientRectangle.Y + 3, ClientRectangle.Width - 20, ClientRectangle.Height);
                    iconWidth = (int)gr.MeasureString(Icon, Resources.Fonts.IconsFont10).Width;
                    iconPadding = 0;

                    gr.SetClip(rect);
                    gr.DrawString(Icon, Resources.Fonts.IconsFont10, font, ClientRectangle.X + 2, ClientRectangle.Y + 3 + ClientRectangle.Height / 2 - 2, _sf);
                }
                if (SelectedObject != null && Font != null && _fontBrush != null)
                {
                    // The text area is the item width minus 20 and is trimmed so it never passes
                    // the incoming clip's right edge. For example, X = 100 and width 195 give 104
                    // to 279; with a clip ending at 250 the width drops by 29 to 146.
                    var rect = new Rectangle(ClientRectangle.X + iconPadding + iconWidth, ClientRectangle.Y, ClientRectangle.Width - 20, ClientRectangle.Height);
                    if (rect.Right > previousClip.Right)
                    {
                        rect.Width -= (int)(rect.Right - previousClip.Right);
                    }

                    gr.SetClip(rect);

                    gr.DrawString(text, Font, font, ClientRectangle.X + iconPadding + iconWidth, ClientRectangle.Y + ClientRectangle.Height / 2 - 2, _sf);
                }

                if (SelectedObject != null && FontSecondary != null && _fontBrushSecondary != null)
                {
                    // The secondary text starts after the measured main text width. With no icon
                    // and text 60 pixels wide, mainFontWidth is 64 and the area is X = 168, width
                    // 111. It is drawn only if more than 10 pixels remain.
                    var mainFontWidth = (int)gr.MeasureString(text, Font).Width + iconPadding;
                    if (!string.IsNullOrEmpty(CachedConnectionName))
                    {
                        var rect = new Rectangle(ClientRectangle.X + iconPadding + mainFontWidth + iconWidth, ClientRectangle.Y, ClientRectangle.Width - 20 - mainFontWidth, ClientRectangle.Height);
                        if (rect.Width > 10)
                        {
                            if (rect.Right > previousClip.Right)
                            {
                                rect.Width -= (int)(rect.Right - previousClip.Right);
                            }

                            gr.SetClip(rect);
                            gr.DrawString(CachedConnectionName, FontSecondary, _fontBrushSecondary, ClientRectangle.X + 1 + mainFontWidth + iconWidth, ClientRectangle.Y + ClientRectangle.Height / 2 - 1, _sf);
                        }
                    }
                }
            }
            catch
            {
                // ignored
            }
            finally
            {
                // Runs even after an exception has been swallowed, so the graphics clip is always
                // put back.
                gr.SetClip(previousClip);
            }

            if (_fontBrushSecondary != null && _buttonGlyphBrush != null)
            {
                var buttonGlyphX = buttonRectangle.Left + 4;
                var buttonGlyphY = 2;

                // Draws three 2 by 2 pixel squares at y 10, 14 and 18, four pixels inside the
                // button's left edge, using the accent brush while the mouse is over the button.
                var brush = _mouseAtButton ? _buttonGlyphBrush : _fontBrushSecondary;
                gr.FillRectangle(brush, buttonGlyphX, 10, buttonGlyphY, buttonGlyphY);
                gr.FillRectangle(brush, buttonGlyphX, 14, buttonGlyphY, buttonGlyphY);
                gr.FillRectangle(brush, buttonGlyphX, 18, buttonGlyphY, buttonGlyphY);
            }
        }

        public override bool ProcessMouseClick(NativeMouseEventArgs e)
        {
            if (Visible && Enabled)
            {
                // Base click handling is not called, so for lookup items a click in either area
                // runs only MouseClickAction and does not raise OnMouseClick or execute Command.
                if (mainRectangle.Contains(e.Location.X, e.Location.Y) || buttonRectangle.Contains(e.Location.X, e.Location.Y))
                {
                    MouseClickAction();
                    return true;
                }
            }

            return false;
        }

        /// <inheritdoc />
        public override bool ProcessMouseMove(NativeMouseEventArgs e)
        {
            // Only updates the hover flag; the glyph colour changes the next time the item is
            // drawn.
            if (buttonRectangle.Contains(e.Location.X, e.Location.Y))
            {
                _mouseAtButton = true;
            }
            else
            {
                _mouseAtButton = false;
            }

            return base.ProcessMouseMove(e);
        }

        /// <inheritdoc />
        public override void ProcessMouseLeave(NativeMouseEventArgs obj)
        {
            _mouseAtButton = false;
            base.ProcessMouseLeave(obj);
        }

        protected virtual void MouseClickAction()
        {

        }
        #endregion

        protected abstract List<NativeMenuItem> GetContextMenuItems();

        public virtual void Populate()
        {
        }

        #region Overrides of ToolBarRendererBaseItem
        /// <inheritdoc />
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            BackGroundColorNormalState = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            BackGroundColorHoverState = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            BackGroundColorActiveHoverState = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            BackGroundColorDisabled = Application.Instance.Themes.SelectedTheme.MiddleBackColor;

            BorderColorNormalState = Application.Instance.Themes.SelectedTheme.PrimaryBorderColor;
            BorderColorHoverlState = Application.Instance.Themes.SelectedTheme.AccentColor;
            BorderColorDisabledState = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
            BorderColorActiveHoverState = Application.Instance.Themes.SelectedTheme.AccentColor;

            // The glyph hover brush takes the accent colour used for the hovered border, and new
            // brushes are created on every theme change.
            _buttonGlyphBrush = new SolidBrush(BorderColorHoverlState);
            ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            ForeColorDisabled = Application.Instance.Themes.SelectedTheme.DisabledTextColor;

            FontBrushHovered = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
            FontBrushActiveHovered = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);

            ForeColorSecondary = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        }
        #endregion
    }
}
