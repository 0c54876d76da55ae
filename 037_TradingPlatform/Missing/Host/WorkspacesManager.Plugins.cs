using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    partial class WorkspacesManager
    {
        /// <summary>Every open plugin: the workspaces' panels, the screens outside workspaces and the cached ones.</summary>
        internal List<IPlugin> Plugins =>
            (this.Workspaces ?? new List<Workspace>()).SelectMany(w => w.Plugins)
                .Concat(this.permanentPluginsCollection ?? new List<IPlugin>())
                .Concat(this.cachingPluginsCollection?.Values ?? Enumerable.Empty<IPlugin>())
                .ToList();
    }
}
