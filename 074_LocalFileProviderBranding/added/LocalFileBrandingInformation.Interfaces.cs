using System;
using System.Linq;
using System.Xml.Linq;
using Localization;
using TradingPlatform.BusinessLayer;

namespace LocalFileProviderBranding
{
    // Joins the branding to the core's interfaces where the part's own members stand in another form:
    // the host asks IsItemHidden with an item type of any kind (a group name, an enum member), and
    // IXElementSerialization also saves the object (the element FromXElement reads, with the values read).
    public partial class LocalFileBrandingInformation
    {
        bool IBrandingInformation.IsItemHidden(object itemType, string itemName) => this.IsItemHidden(itemType?.ToString(), itemName);

        public XElement ToXElement()
        {
            var element = new XElement(StringTable.BrandingInformation());
            void Add(string name, object value)
            {
                if (value != null)
                    element.Add(new XElement(name, value));
            }

            string applicationName = this.ApplicationName;
            if (applicationName != null && !Environment.Is64BitProcess && applicationName.EndsWith(StringTable.X86Suffix()))
                applicationName = applicationName.Substring(0, applicationName.Length - StringTable.X86Suffix().Length);

            Add(StringTable.ApplicationName(), applicationName);
            Add(StringTable.ApplicationID(), this.ApplicationID);
            Add(StringTable.CopyrightDetails(), this.CopyrightDetails);
            Add(StringTable.PrivacyPolicyUrl(), this.PrivacePolicyUrl);
            Add(StringTable.TermsOfUseUrl(), this.TermsOfUseUrl);
            Add(StringTable.OfficialWebSite(), this.OfficialWebSite);
            Add(StringTable.LiveChatUrl(), this.LiveChatUrl);
            Add(StringTable.UpdateUrl(), this.UpdateUrl);
            Add(StringTable.PricingPageUrl(), this.PricingPageUrl);
            Add(StringTable.AccountDashboardUrl(), this.AccountDashboardUrl);
            Add(StringTable.WelcomeScreenText(), this.WelcomeScreenText);
            Add(StringTable.HelpCustomUrl(), this.HelpCustomURL);
            Add(StringTable.GitCustomUrl(), this.GitCustomURL);
            Add(StringTable.ReleaseNotesUrl(), this.ReleaseNotesURL);
            Add(StringTable.GrayLabel(), this.IsGrayLabel);

            element.Add(new XElement(StringTable.HelpLinks(), (this.HelpLinks ?? Array.Empty<BrandingInformationHelpLink>()).Select(link =>
                new XElement(StringTable.HelpLinks(),
                    link.Text == null ? null : new XAttribute(StringTable.Text(), link.Text),
                    link.URL == null ? null : new XAttribute(StringTable.URL(), link.URL),
                    link.Separator ? new XAttribute(StringTable.SeparatorBefore(), StringTable.True()) : null))));

            // A key is the group's name, the separator, the item's name (a group name holds no separator).
            string separator = StringTable.ItemKeySeparator();
            element.Add(new XElement(StringTable.HideItems(), this._hiddenItems
                .Select(key => new { Type = key.Substring(0, key.IndexOf(separator, StringComparison.Ordinal)), Name = key.Substring(key.IndexOf(separator, StringComparison.Ordinal) + separator.Length) })
                .GroupBy(item => item.Type)
                .Select(group => new XElement(group.Key, new XAttribute(StringTable.Hide(), StringTable.HiddenValue()),
                    group.Select(item => new XElement(group.Key, item.Name))))));

            return element;
        }
    }
}
