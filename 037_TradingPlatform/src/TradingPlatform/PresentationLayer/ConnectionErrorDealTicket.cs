/*
 * Deal ticket for a connection whose last attempt failed: its description is the connection name
 * and the message of LastConnectionResult. Its action sends a command that opens a plugin with
 * this connection's info and the info of all connections.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class ConnectionErrorDealTicket : DealTicket, IConnectionBindedObject
    {
        private readonly ConnectionInfo connectionInfo;

        /// <summary>
        /// The explicit interface member exposes the id of the stored ConnectionInfo, so the ticket
        /// holds no reference to the Connection after construction.
        /// </summary>
        string IConnectionBindedObject.ConnectionId => connectionInfo.ConnectionId;

        public ConnectionErrorDealTicket(Connection connection)
        {
            connectionInfo = connection.Info;
            Header = a.bt.낒냮();
            Description = connection.Name + a.bt.낒냴() + connection.LastConnectionResult.Message;
            Type = DealTicketType.ConnectionError;
            CustomAction = new Action(OpenConnectionSettings);
        }

        private void OpenConnectionSettings()
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = a.bt.낒냖(),
                Parameters = new PluginParameters()
                    .Add(a.bt.낗(), connectionInfo)
                    .Add(a.bt.낒냄(), Core.Instance.Connections.ConnectionsInfo)
            });
        }
    }
}
