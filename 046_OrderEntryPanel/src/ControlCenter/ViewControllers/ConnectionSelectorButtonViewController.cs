/*
 * A button that shows the connection state through CSS classes and opens the connection screen
 * when clicked. The caller pushes state through UpdateConnectionsState, which acts only when the
 * state differs from the last one it applied; it then clears all four state classes and adds the
 * ones for the new state. The favorite-changed callback from the constructor is passed to the
 * opened plugin as its "UPDATE_ACTION" parameter. The Host extern alias lets the code name the
 * host application's Application type as Host::.
 */
extern alias Host;
namespace ControlCenter.ViewControllers
{
    using System;
    using System.Drawing;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class ConnectionSelectorButtonViewController : ViewController
    {
        #region Constants

        private const string CLASS_CONNECTION_STATE_DISCONNECTED = "disconnected";
        private const string CLASS_CONNECTION_STATE_ACTIVE = "active";
        private const string CLASS_CONNECTION_STATE_WARNING = "warning";
        private const string CLASS_CONNECTION_STATE_CONNECTING = "connecting";

        #endregion

        #region Fields

        private ButtonViewController button;

        /// <summary>
        /// Callback from the creator, handed on to the opened connection plugin so that plugin can
        /// report changes back.
        /// </summary>
        private Action OnFavoriteChanged;

        /// <summary>
        /// Nullable, so the first UpdateConnectionsState call always applies its classes, whatever
        /// the state is.
        /// </summary>
        private ConnectionState? previousState;

        /// <summary>
        /// State classes go to the ":button" child element, while the inner ButtonViewController
        /// binds to this controller's own ElementId.
        /// </summary>
        private readonly string buttonId;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Forwards to the inner button, so it works only after OnInitialize has created it.
        /// </summary>
        public override string Tooltip { get => this.button.Tooltip; set => this.button.Tooltip = value; }

        #endregion Properties

        internal ConnectionSelectorButtonViewController(IHtmlBindable bindedObject, string elementId, Action favoriteChanged)
            : base(bindedObject, elementId)
        {
            this.OnFavoriteChanged = favoriteChanged;
            this.buttonId = this.ElementId + ":button";
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.button = new(this.BindedObject, this.ElementId);
            this.button.Initialize();
            this.button.Click += this.ConnectionSelectorButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.button.Populate();
        }

        public void UpdateConnectionsState(ConnectionState state)
        {
            if(this.previousState == state)
                return;

            this.previousState = state;

            // All four classes are cleared first, so a state change never leaves classes from the
            // previous state behind.
            this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, CLASS_CONNECTION_STATE_ACTIVE);
            this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, CLASS_CONNECTION_STATE_WARNING);
            this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, CLASS_CONNECTION_STATE_DISCONNECTED);
            this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.RemoveClass, CLASS_CONNECTION_STATE_CONNECTING);

            switch(state)
            {
                case ConnectionState.Connected:
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, CLASS_CONNECTION_STATE_ACTIVE);
                    break;
                // Connecting adds two classes, "warning" and "connecting", so the page can style
                // it both like a partial connection and as in progress.
                case ConnectionState.Connecting:
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, CLASS_CONNECTION_STATE_WARNING);
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, CLASS_CONNECTION_STATE_CONNECTING);
                    break;
                case ConnectionState.PartiallyConnected:
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, CLASS_CONNECTION_STATE_WARNING);
                    break;
                case ConnectionState.Disconnected:
                // Any state not listed is shown as disconnected.
                default:
                    this.BindedObject.UpdateHtml(this.buttonId, HtmlAction.AddClass, CLASS_CONNECTION_STATE_DISCONNECTED);
                    break;
            }
        }

        private void ConnectionSelectorButtonViewController_Click(object sender, EventArgs e)
        {
            var bounds = this.button.Bounds;
            this.OpenConnectionScreen();
        }

        private void OpenConnectionList()
        {
            var bounds = this.button.Bounds;

            var connectionScreenPluginOpenCommand = new ApplicationCommandOpenPlugin()
            {
                Name = "ConnectionsSelectorPlugin",
                Parameters = new PluginParameters()
                    .Add("POSITION", new Point(bounds.X + (bounds.Width / 2), bounds.Bottom + 3))
                    .Add("UPDATE_ACTION", this.OnFavoriteChanged)
            };
            Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(connectionScreenPluginOpenCommand);
        }

        /// <summary>
        /// Sends an open-plugin command to the host application for the ConnectionScreenPlugin,
        /// carrying only the update callback.
        /// </summary>
        private void OpenConnectionScreen()
        {
            var parameters = new PluginParameters().Add("UPDATE_ACTION", this.OnFavoriteChanged);
            var connectionScreenPluginOpenCommand = new ApplicationCommandOpenPlugin()
            {
                Name = "ConnectionScreenPlugin",
                Parameters = parameters
            };
            Host::TradingPlatform.PresentationLayer.Application.Instance.SendCommand(connectionScreenPluginOpenCommand);
        }
    }
}
