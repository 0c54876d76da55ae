/*
 * Provides the shared base for scalper view renderers: it stores a rectangle, visibility, tooltip,
 * name and theme colors, and turns each color into a brush that Draw uses to fill the background.
 * Every input hook, from mouse wheel to key down, returns false by default, so an event counts as
 * handled only in a derived class that overrides the hook. Cursor, tooltip, menu and settings
 * hooks also return neutral values. Assigning Visible raises VisibilityChanged, and while hidden
 * the renderer reports an empty rectangle and draws nothing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    public abstract class ScalperRendererBase : ILocalizable, IDisposable, ICustomizable, IThemeChanged
    {
        private string toolTip;
        private bool visible;
        private Rectangle rectangle;
        private Color backColor;
        protected Brush backBrush;
        private Color foreColor;
        protected Brush foreBrush;
        private string name;
        /// <summary>
        /// The field is static, so one assignment through AbbreviateVolumes applies to every
        /// renderer instance at once.
        /// </summary>
        private static bool abbreviateVolumes;

        /// <summary>
        /// ToolTip
        /// </summary>
        public string ToolTip
        {
            get => toolTip;
            set => toolTip = value;
        }

        /// <summary>
        /// Cell visibility
        /// NOTE: not only cell in tool view, but others data fields of cell
        /// </summary>
        public virtual bool Visible
        {
            get => visible;
            set
            {
                // VisibilityChanged fires on every assignment, even when the new value equals the
                // old one, and passes this renderer as its argument.
                visible = value;
                VisibilityChanged?.Invoke(this);
            }
        }

        /// <summary>
        /// Rectangle in ui
        /// </summary>
        public Rectangle Rectangle
        {
            // A hidden renderer reports Rectangle.Empty, so anything that reads this property sees
            // a zero-size area. The stored rectangle is kept and is returned again once Visible is
            // true.
            get => Visible ? rectangle : Rectangle.Empty;
            set => rectangle = value;
        }

        /// <summary>
        /// Back color
        /// </summary>
        public Color BackColor
        {
            get => backColor;
            protected set
            {
                backColor = value;
                // Color.Empty clears the brush, and Draw then skips the background fill. Any other
                // color, transparent included, gets a new SolidBrush.
                if (value.IsEmpty)
                {
                    backBrush = null;
                }
                else
                {
                    backBrush = new SolidBrush(backColor);
                }
            }
        }

        /// <summary>
        /// Fore color
        /// </summary>
        public Color ForeColor
        {
            get => foreColor;
            protected set
            {
                foreColor = value;

                // Follows the same empty-color rule as BackColor. Draw here never uses foreBrush,
                // so only derived classes paint with it.
                if (value.IsEmpty)
                {
                    foreBrush = null;
                }
                else
                {
                    foreBrush = new SolidBrush(foreColor);
                }
            }
        }

        /// <summary>
        /// Tool view name
        /// </summary>
        public string Name
        {
            get => name;
            set => name = value;
        }

        public static bool AbbreviateVolumes
        {
            get => abbreviateVolumes;
            set => abbreviateVolumes = value;
        }
        /// <summary>
        /// Constructor
        /// </summary>

        public ScalperRendererBase()
        {
            // The field is assigned directly, so no VisibilityChanged event fires during
            // construction.
            visible = true;
        }
        public event Action<ScalperRendererBase> VisibilityChanged;
        /// <summary>
        /// Draws all renderer ui staff
        /// </summary>
        public virtual void Draw(Graphics gr)
        {
            // Overrides that call base.Draw get this visibility check and the background fill.
            if (!Visible)
                return;

            // Because Visible was checked above, Rectangle here is the stored rectangle, not
            // Rectangle.Empty.
            if (backBrush != null)
                gr.FillRectangle(backBrush, Rectangle);
        }

        /// <summary>
        /// Theme was changed
        /// </summary>
        public virtual void OnThemeChanged()
        {
        }

        public virtual void Localize()
        {
        }

        /// <summary>
        /// Each Process hook returns true when it consumes the event; the base class consumes none.
        /// </summary>
        public virtual bool ProcessMouseWheel(ScalperMouseNativeEventArgs e)
        {
            return false;
        }

        public virtual bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            return false;
        }

        public virtual bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            return false;
        }

        public virtual bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            return false;
        }

        public virtual bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            return false;
        }

        public virtual bool ProcessMouseLeave(EventArgs e)
        {
            return false;
        }

        public virtual void Dispose()
        {
        }

        public virtual bool ProcessKeyDown(NativeKeyEventArgs e)
        {
            return false;
        }

        public virtual NativeCursors GetCursor(Point location)
        {
            return NativeCursors.None;
        }
        public virtual string GetToolTip(Point mouseCoords)
        {
            return string.Empty;
        }

        /// <summary>
        /// Custom settings
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            // The getter builds a new empty list on each read, so an override can append its own
            // items to base.Settings without altering later reads. The setter discards the value
            // it receives.
            get => new List<SettingItem>();
            set
            {
            }
        }

        public virtual IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
        {
            // By default there are no menu items, and the result is null rather than an empty
            // sequence.
            return null;
        }

        public virtual void TickAsync()
        {
        }
    }
}
