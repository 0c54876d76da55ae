/*
 * Provides the standalone, dockable symbol details panel, which takes part in linking. Initialize
 * registers the linking service. Every symbol change is then published on the symbol scope, so
 * linked panels follow this panel's symbol. The ILinkable members delegate to that same service,
 * so they rely on Initialize having registered it first.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace SymbolDetailsPanel
{
    public class SymbolDetailsPanel : SymbolDetails, ILinkable
    {
        #region Static

        public static PluginInfo GetInfo()
        {
            var windowParameters = NativeWindowParameters.Panel;
            // Lets content be dropped onto the panel window.
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.UtilityProcess;

            return new PluginInfo
            {
                Name = "SymbolDetailsPanel",
                Title = loc.key("Symbol info"),
                Group = PluginGroup.InformationalPanels,
                ShortName = "Sym",
                SortIndex = 20,
                WindowParameters = windowParameters,
                HelpURL = "https://help.mitano.com/informational-panels/symbol-info",
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        #endregion

        public override void Initialize()
        {
            base.Initialize();

            // Must run before LinkingState, LinkingStateChanged or PublishLinking are used,
            // because each of them resolves this service through GetService.
            this.RegisterService<LinkingPluginService>();
        }

        private protected override void SymbolController_ValueChanged()
        {
            base.SymbolController_ValueChanged();
            // Publishes after the base handler has run, so linked panels receive CurrentSymbol as
            // it stands once base processing is done.
            this.PublishLinking(LinkingScope.Symbol, this.CurrentSymbol);
        }

        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        /// <summary>
        /// Handlers are attached directly to the service's event, so the service holds the
        /// subscriptions and the panel keeps no handler list of its own.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
    }
}
