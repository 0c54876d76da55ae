/*
 * A dockable account-info panel that adds linking by account. Initialize registers a
 * LinkingPluginService that is limited to the Account scope. Every change of the account
 * controller's value then publishes the current account to linked plugins. LinkingState and
 * LinkingStateChanged forward to the same service, which must already be registered when they are
 * used. The plugin info places the panel in the Info group, allows manual creation and lets
 * templates save the symbol and account.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.Presentation;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.VerticalTable;

namespace AccountDetailsPanel
{
    public class AccountDetailsPanel : AccountDetails, ILinkable
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AccountDetailsPanel",
                Title = loc.key("Account info"),
                Group = PluginGroup.Info,
                ShortName = "Acc",
                SortIndex = 10,
                HelpURL = "https://help.example/informational-panels/account-info",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowDrop = true,
                    BrowserUsageType = BrowserUsageType.Off,
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ACCOUNT_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true },
                },
                AllowSaveSymbolAndAccountToTemplate = true,
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            // GetService calls made later in this class depend on this registration.
            this.RegisterService<LinkingPluginService>(s => s.AllowedScopes = new[] { LinkingScope.Account });
        }

        private protected override void AccountController_ValueChanged()
        {
            // The base handler runs first, and the account published is CurrentAccount as it
            // stands after that call.
            base.AccountController_ValueChanged();
            this.PublishLinking(LinkingScope.Account, CurrentAccount);
        }

        public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;

        /// <summary>
        /// Add and remove are forwarded, so subscribers attach directly to the service's event
        /// rather than to the panel.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
    }
}
