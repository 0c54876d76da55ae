using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
    /// <summary>
    /// The control center's favourite-connections block (its class is not in the sources), written from ControlCenter's
    /// calls: the connections button (ConnectionSelectorButtonViewController, showing the state of all connections) and
    /// one tile (007's FavoriteConnectionViewController) per favourite connection of the core. A tile's click opens the
    /// connections screen on it, its menu connects or disconnects it or takes it off the favourites.
    /// </summary>
    internal class FavoriteConnectionsHolderViewController : ViewController
    {
        private const string ID_HOLDER = "favorite_connections";
        private const string ID_BUTTON = "connections_button";

        private readonly ConnectionSelectorButtonViewController button;
        private readonly List<FavoriteConnectionViewController> tiles = new List<FavoriteConnectionViewController>();

        public FavoriteConnectionsHolderViewController(IHtmlBindable bindedObject)
            : base(bindedObject, ID_HOLDER)
        {
            this.button = new ConnectionSelectorButtonViewController(bindedObject, ID_BUTTON, this.PopulateConnections);
        }

        public override string Tooltip { get => this.button.Tooltip; set => this.button.Tooltip = value; }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.button.Initialize();
            Core.Instance.Connections.ConnectionStateChanged += this.Connections_ConnectionStateChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.button.Populate();
            this.PopulateConnections();
        }

        public override void Dispose()
        {
            Core.Instance.Connections.ConnectionStateChanged -= this.Connections_ConnectionStateChanged;
            this.ClearTiles();
            this.button.Dispose();
            base.Dispose();
        }

        /// <summary>The page re-checks its borders (the block sits next to the favourite panels).</summary>
        public void CheckBorders() => this.BindedObject.UpdateHtml(string.Empty, HtmlAction.RunJS, "checkBorders()");

        public void OpenConnectionScreen(ConnectionInfo connectionInfo)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ConnectionScreenPlugin",
                Parameters = new PluginParameters()
                    .Add("PARAMETER", connectionInfo)
                    .Add("UPDATE_ACTION", new Action(this.PopulateConnections))
            });
        }

        private void PopulateConnections()
        {
            this.ClearTiles();
            foreach (ConnectionInfo info in Core.Instance.Connections.ConnectionsInfo.Where(ci => ci.IsFavourite))
            {
                var tile = new FavoriteConnectionViewController(this.BindedObject, info);
                tile.Initialize();
                tile.Populate();
                tile.ConnectionClicked += this.OpenConnectionScreen;
                tile.ConnectionRequested += this.ToggleConnection;
                tile.FavoriteStatusUpdated += this.PopulateConnections;
                this.tiles.Add(tile);
            }
            this.UpdateConnectionsState();
            this.CheckBorders();
        }

        private void ClearTiles()
        {
            foreach (var tile in this.tiles)
            {
                tile.ConnectionClicked -= this.OpenConnectionScreen;
                tile.ConnectionRequested -= this.ToggleConnection;
                tile.FavoriteStatusUpdated -= this.PopulateConnections;
                tile.Dispose();
            }
            this.tiles.Clear();
        }

        private void ToggleConnection(ConnectionInfo info)
        {
            var connection = Core.Instance.Connections[info.ConnectionId] ?? Core.Instance.Connections.CreateConnection(info);
            switch (connection.State)
            {
                case ConnectionState.Connecting:
                    return;
                case ConnectionState.Connected:
                    Task.Run(connection.Disconnect);
                    break;
                default:
                    Task.Run(connection.Connect);
                    break;
            }
        }

        private void Connections_ConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e) => this.UpdateConnectionsState();

        /// <summary>All connections connected, some of them, one connecting, or none.</summary>
        private void UpdateConnectionsState()
        {
            Connection[] all = Core.Instance.Connections.All;
            int connected = all.Count(c => c.State == ConnectionState.Connected);
            ConnectionState state = all.Any(c => c.State == ConnectionState.Connecting) ? ConnectionState.Connecting
                : connected == 0 ? ConnectionState.Disconnected
                : connected == all.Length ? ConnectionState.Connected
                : ConnectionState.PartiallyConnected;
            this.button.UpdateConnectionsState(state);
        }
    }
}
