/*
 * Deal ticket listing licence restrictions: the description joins the rule description of each
 * item's LicenceKey with a separator and adds trailing text. For empty items only that trailing
 * text remains. Its action opens the branding account dashboard URL through the shell.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Licence;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class LicenceRestrictionDealTicket : DealTicket
    {
        public LicenceRestrictionDealTicket(IEnumerable<LicenceItem> items)
        {
            Header = a.bt.낒냋();
            Description = string.Join(a.bt.낒낟(), items.Select(item => CoreLicenceKeys.GetRuleDescription(item.LicenceKey))) + a.bt.낒냆();
            Type = DealTicketType.Licence;
            CustomAction = () =>
            {
                // UseShellExecute is required so that a URL rather than an executable path can be
                // passed as FileName.
                Process.Start(new ProcessStartInfo()
                {
                    FileName = Application.Instance.BrandingInformation.AccountDashboardUrl,
                    UseShellExecute = true
                });
            };
        }
    }
}
