/*
 * Deal ticket announcing a new version, whose description ends with the version's ToString text.
 * Its action sends a command that opens a plugin identified by a name and a marker.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class NewVersionDealTicket : DealTicket
    {
        public NewVersionDealTicket(Version version)
        {
            Header = a.bt.낒냘();
            Description = a.bt.낒날() + version;
            Type = DealTicketType.NewVersion;
            CustomAction = () =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = a.bt.냎냕(),
                    Marker = a.bt.냎냀()
                });
            };
        }
    }
}
