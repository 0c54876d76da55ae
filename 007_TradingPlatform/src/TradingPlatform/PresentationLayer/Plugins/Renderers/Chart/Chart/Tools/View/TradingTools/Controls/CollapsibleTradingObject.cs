using System;

using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Skins;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    public class ButtonController : TextRectangleController
    {
        public ButtonController()
        {
            // Buttons round all four corners by default; callers narrow this when a button sits at
            // the end of a joined plate.
            EdgeFilter = RectangleEdgeFilter.All;
        }
    }

    public class ButtonWithCustomWidthController : ButtonController
    {
        public int GetWidth(Graphics gr)
        {
            return CalculateWidth(gr);
        }
    }

    /// <summary>
    /// Base for labels that fold down to their glyph button. It owns the price tag and shadow and
    /// sends the close and collapse clicks on.
    /// </summary>
    public abstract class CollapsibleTradingObject : MouseProcessingObject, IThemeChanged
    {

        protected const string CloseCrossGlyph = "\uE945";
        protected const string UncollapseGlyph = "\uE904";
        protected const string CollapseGlyph = "\uE90C";

        /// <summary>
        /// Space between the controls
        /// </summary>
        protected const int SPACE_BETWEEN_CONTOLS = 4;


        protected abstract void UpdateGleyphButtonEdges();
        private readonly string glyph;
        protected virtual string Glyph => glyph;

        /// <summary>
        /// UpperLeftCorner position
        /// </summary>
        private Point location;
        public Point Location
        {
            get
            {
                return location;
            }
            set
            {
                location = value;
            }
        }

        private bool errorMode;
        public bool ErrorMode
        {
            get
            {
                return errorMode;
            }
            set
            {
                errorMode = value;
            }
        }

        //----------------------------------
        // Draw info controllers: info, price etc
        //----------------------------------
        protected InfoRectangleController priceController;
        protected ShadowController shadowController;
        
        /// <summary>
        /// Shows that the object body is hovered itself, e.g. not child item is hovered
        /// </summary>
        private bool isBodyHovered;
        public bool IsBodyHovered
        {
            get
            {
                return isBodyHovered;
            }
            protected set
            {
                isBodyHovered = value;
            }
        }

        /// <summary>
        /// Shows that the mouse is captured by the object
        /// </summary>
        private bool isMouseCaptured;
        public bool IsMouseCaptured
        {
            get
            {
                return isMouseCaptured;
            }
            protected set
            {
                isMouseCaptured = value;
            }
        }

        private bool drawPriceLine = true;
        public virtual bool DrawPriceLine 
        { 
            get 
            {
                return drawPriceLine;
            } 
            set 
            {
                drawPriceLine = value;
            }
        }

        public event EventHandler<EventArgs> OnClose;

        public event EventHandler<EventArgs> OnCollapseStateChanged;

        /// <summary>
        /// Create object
        /// </summary>
        public CollapsibleTradingObject()
        {
            shadowController = new ShadowController();
            priceController = new InfoRectangleController();
        }

        /// <summary>
        /// Height of the controls
        /// </summary>
        private int height;
        public int Height
        {
            get
            {
                return height;
            }
            protected set
            {
                height = value;
            }
        }

        /// <summary>
        /// Represent state when object is collapsed 
        /// </summary>
        public virtual bool IsCollapsed
        {
            get
            {
                return isCollapsed;
            }

            set
            {
                // The field is set before the edge and visibility updates so they read the new
                // state.
                isCollapsed = value;
                UpdateGleyphButtonEdges();
                UpdateControlsVisibility();
            }
        }

        /// <summary>
        /// Represent state when mouse cursor is within object bounds 
        /// </summary>
        public virtual bool IsHovered
        {
            get
            {
                return isHovered;
            }
            set
            {
                isHovered = value;
                UpdateControlsVisibility();
            }
        }
        private bool isHovered;

        /// <summary>
        /// Shows that price Chart Panel is hovered 
        /// and associated product's symbol should be highlighted in the Chart Panel
        /// </summary>
        public virtual bool HighlightRequired
        {
            get
            {
                return highlightRequired;
            }
            set
            {
                highlightRequired = value;
            }
        }
        bool highlightRequired;

        public virtual void Initialize()
        {
            Localize();
        }

        protected virtual void UpdateControlsVisibility()
        {
            // The price tag stays visible while collapsed only when the label is hovered, so a
            // collapsed label shows just its glyph until the mouse is over it.
            priceController.IsVisible = !IsCollapsed || IsHovered;
        }

        /// <summary>
        /// Represent collapsed state
        /// </summary>
        private bool isCollapsed;

        /// <summary>
        /// Trigger OnClose event
        /// </summary>
        protected void InvokeOnClose()
        {
            OnClose?.Invoke(this, new EventArgs());
        }

        #region Proxying events

        protected void GlyphButton_OnClick(object sender, EventArgs e)
        {
            //just trigger logic
            IsCollapsed = !IsCollapsed;
        }

        /// <summary>
        /// Close button is pressed handle the rest logic
        /// </summary>
        protected void CloseGlyphButton_OnClick(object sender, EventArgs e)
        {
            InvokeOnClose();
        }

        #endregion

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // priceController is created in the constructor; the null check covers a call from the
            // base class before that.
            priceController?.OnThemeChanged();
        }
    }
}
