/*
 * Base toolbar item that holds layout, bindable Visible, Enabled and Command state, and default
 * mouse handling; subclasses supply drawing and layout by overriding Draw and CalcClientRectangle.
 * A click is handled only when the item is visible, enabled and the point falls inside
 * ClientRectangle; it then raises OnMouseClick and tries to execute the bound command with the
 * item's corner location. Changing Visible or Enabled marks the parent toolbar for redraw.
 * ClientRectangle starts empty, so hit testing fails for every point until a layout pass fills it.
 */
using System;
using System.Drawing;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public class ToolBarRendererBaseItem : BindableEntity, ICommandBindableEntity, IThemeChanged, IDisposable, IVisualPriority
    {
        #region Public variables
        /// <summary>
        /// May be null when the item is not attached; the members in this class check it before
        /// use.
        /// </summary>
        public ToolBarRenderer parentToolbar;

        /// <summary>
        /// A public mutable struct field, so subclasses assign its X, Y, Width and Height in place
        /// during layout.
        /// </summary>
        public Rectangle ClientRectangle = Rectangle.Empty;
        #endregion

        public ToolBarRendererBaseItemHorizontalAligment HorizontalAligment { get; set; }
        public ToolBarRendererBaseItemState State { get; set; }
        public int Padding { get; set; }

        private bool _visible = true;

        [Bindable("visible")]
        public bool Visible
        {
            get => _visible;
            // The redraw request runs on every assignment, including when the value does not
            // change.
            set
            {
                SetValue(ref _visible, value, propertyName: AssemblyResources.BindablePropertyVisibility);
                parentToolbar?.BGisDirty();
            }
        }

        private bool _enabled = true;

        [Bindable("enabled")]
        public bool Enabled
        {
            get => _enabled;
            set
            {
                SetValue(ref _enabled, value, propertyName: AssemblyResources.BindablePropertyEnabled);
                parentToolbar?.BGisDirty();
            }
        }

        public string Tooltip { get; set; }
        public object Tag { get; set; }

        public event Action<ToolBarRendererBaseItem> OnMouseClick;
        public event Action OnMouseDown;
        public string Id { get; set; }
        public int SortIndex { get; set; }
        public int RowIndex { get; set; }
        public virtual string Name { get; set; }

        public bool SkipMouseDoubleClick { get; set; }
        #region Methods
        public virtual void Draw(Graphics gr)
        {
            // there is nothing to draw in this class
            var visible = Visible;
        }

        public virtual void CalcClientRectangle(int x, int y, Graphics gr)
        {
        }

        /// <summary>
        /// The corner passed to TryExecuteCommand is in screen coordinates when a parent toolbar
        /// exists, and otherwise stays in the item's own coordinate space. Returning true reports
        /// the click as handled.
        /// </summary>
        public virtual bool ProcessMouseClick(NativeMouseEventArgs e)
        {
            if (Visible)
            {
                if (Enabled)
                {
                    if (HitTest(e.Location.X, e.Location.Y))
                    {
                        OnMouseClick?.InvokeSafely(this);
                        var location = parentToolbar != null 
                            ? parentToolbar.PointToScreen(ClientRectangle.X, ClientRectangle.Y) 
                            : new Point(ClientRectangle.X, ClientRectangle.Y);
                        this.TryExecuteCommand(location);
                        return true;
                    }
                }
            }

            return false;
        }

        public virtual bool ProcessMouseMove(NativeMouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Uses the same visible, enabled and hit-test guards as a click, but only raises
        /// OnMouseDown and never runs the command.
        /// </summary>
        public virtual void ProcessMouseDown(NativeMouseEventArgs e)
        {
            if (Visible)
            {
                if (Enabled)
                {
                    if (HitTest(e.Location.X, e.Location.Y))
                    {
                        OnMouseDown?.Invoke();
                    }
                }
            }
        }

        public virtual void ProcessMouseLeave(NativeMouseEventArgs obj)
        {
        }

        /// <summary>
        /// Coordinates must be in the same space as ClientRectangle; Rectangle.Contains includes
        /// the left and top edges but excludes the right and bottom edges.
        /// </summary>
        public virtual bool HitTest(int x, int y)
            => ClientRectangle.Contains(new Point(x, y));

        public virtual void OnThemeChanged()
        {
        }

        public virtual void Dispose()
        {
        }
        #endregion

        #region Implementation of ICommandBindableEntity

        private ICommand _command;

        /// <inheritdoc />
        [Bindable("command")]
        public ICommand Command
        {
            get => _command;
            // Going through SetValue raises the change notification under the command property
            // name that the binding code listens for.
            set => SetValue(ref _command, value, propertyName: BindingConstants.CommandPropertyName);
        }

        #endregion
    }
}
