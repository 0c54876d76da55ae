/*
 * Shows a popup of the user's favourite connections and lets the user connect, disconnect or open
 * each one. When it receives parameters, Populate takes the current favourite ConnectionInfo
 * entries and stores the opener's refresh callback. It then removes the previous row controllers
 * and their HTML, and builds one controller per favourite, wiring its events to the handlers here.
 * A connection request connects or disconnects depending on the connection's state. A click opens
 * the connection screen plugin with the same callback and closes this window, and hiding the
 * window raises "PopupClose".
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ConnectionsSelectorPlugin
{
    public class ConnectionsSelectorPlugin : Plugin
    {
        /// <summary>
        /// Element id of the HTML container that holds the favourite rows; it is emptied each time
        /// the list is rebuilt.
        /// </summary>
        private const string ID_FAVORITES_CONNECTIONS = "favoritesConnection";
        private const int PANEL_WIDTH = 220;

        /// <summary>
        /// Callback supplied by the opener under "UPDATE_ACTION", invoked when a row reports a
        /// favourite change and passed on to the connection screen; it is null when the parameter
        /// is absent or is not an Action.
        /// </summary>
        public Action UpdateFavoriteStateAction { get; private set; }

        public static PluginInfo GetInfo()
        {
            // A lazily cached, transparent popup opened relative to the mouse cursor; "PopupClose"
            // is declared here so the event raised on hide can reach subscribers.
            return new PluginInfo
            {
                Name = "ConnectionsSelectorPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.CachedLazyLoad,
                    PluginType = PluginType.Transparent,
                    WindowBehavior = NativeWindowBehavior.ManagedPlugin,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.Empty,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.MouseCursorRelative,
                },
                SupportedEvents = new[] { "PopupClose" }
            };
        }

        public override Size DefaultSize => new Size(width: PANEL_WIDTH, height: 500);

        private List<FavoriteConnectionViewController> favoriteConnectionControllers;
        private List<ConnectionInfo> connectionsInfo;

        public override void Initialize()
        {
            base.Initialize();
            favoriteConnectionControllers = new List<FavoriteConnectionViewController>();
            // Subscribed once in Initialize, so repeated Populate calls on the cached window add
            // no further subscriptions.
            Window.VisibleChangedNative += Window_VisibleChangedNative;
        }

        private void Window_VisibleChangedNative(INativeWindow obj)
        {
            // Only hiding the window raises PopupClose; showing it raises nothing.
            if (!Window.IsVisibleNative)
            {
                RizeEvent("PopupClose");
            }
        }

        public override void Populate(PluginParameters args = null)
        {
            // Null args do nothing, so the previously built rows stay as they are.
            if (args is not null)
            {
                PluginParameters parameters = args;
                // The list is a snapshot taken now, so favourites changed afterwards only appear
                // after the next Populate.
                connectionsInfo = Core.Instance.Connections.ConnectionsInfo.Where(ci => ci.IsFavourite).ToList();
                UpdateFavoriteStateAction = parameters.GetParam("UPDATE_ACTION") as Action;

                base.Populate(args);
                // Runs before the new controllers render, so old rows and their controllers do not
                // remain beside the new ones.
                ClearConnectionControllers();

                // This local list shadows the field, and the field is replaced only after every
                // controller has been built and wired.
                var favoriteConnectionControllers = new List<FavoriteConnectionViewController>();
                foreach (var connectionInfo in connectionsInfo)
                {
                    if (connectionInfo.IsFavourite)
                    {
                        var connectionController = new FavoriteConnectionViewController(Window.Browser, connectionInfo);
                        connectionController.Initialize();
                        connectionController.Populate();
                        connectionController.ConnectionClicked += Controller_ConnectionClicked;
                        connectionController.ConnectionRequested += Controller_ConnectionRequested;
                        connectionController.FavoriteStatusUpdated += Controller_FavoriteStatusUpdated;
                        favoriteConnectionControllers.Add(connectionController);
                    }
                }
                this.favoriteConnectionControllers = favoriteConnectionControllers;
            }
        }

        private void Controller_FavoriteStatusUpdated()
        {
            UpdateFavoriteStateAction?.Invoke();
        }

        private void Controller_ConnectionRequested(ConnectionInfo info)
        {
            // Reuses an existing connection with this id, or creates one from the stored info when
            // none exists.
            var connection = Core.Instance.Connections[info.ConnectionId];

            if (connection is null)
            {
                connection = Core.Instance.Connections.CreateConnection(info);
            }

            // A connection that is still connecting ignores repeated requests.
            if (connection.State == ConnectionState.Connecting)
            {
                return;
            }

            switch (connection.State)
            {
                // A broken connection is disconnected, not reconnected; if local orders belong to
                // it, the user is asked to confirm first, because disconnecting deletes those
                // orders.
                case ConnectionState.Broken:
                    bool hasLocalOrders = Core.Instance.LocalOrders.Any(o => o.ConnectionId == connection.Id);
                    if (hasLocalOrders)
                    {
                        connection.DisconnectWithConfirmation($"Local Orders detected for {connection.Name}. They will be permanently deleted. Do you want to continue disconnecting?");
                    }
                    else
                    {
                        // Disconnect runs on the thread pool so the UI thread is not blocked, and
                        // the task is not awaited.
                        Task.Run(connection.Disconnect);
                    }
                    break;
                case ConnectionState.Connected:
                    Task.Run(connection.Disconnect);
                    break;
                default:
                    // Any other state, such as disconnected, starts a connect in the background.
                    _ = Task.Run(connection.Connect);
                    break;
            }
        }

        private void ClearConnectionControllers()
        {
            // Each controller is detached from the click handler and disposed before the list is
            // cleared.
            foreach (var connectionController in favoriteConnectionControllers)
            {
                connectionController.ConnectionClicked -= Controller_ConnectionClicked;
                connectionController.Dispose();
            }
            favoriteConnectionControllers.Clear();
            Window.Browser.UpdateHtml(ID_FAVORITES_CONNECTIONS, HtmlAction.Clear, "");
        }

        private void Controller_ConnectionClicked(ConnectionInfo connectionInfo)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ConnectionScreenPlugin",
                Parameters = new PluginParameters()
                    .Add("PARAMETER", connectionInfo)
                    .Add("UPDATE_ACTION", UpdateFavoriteStateAction)
            });
            // Closes this popup once the connection screen has been requested.
            Window.Close();
        }
    }
}
