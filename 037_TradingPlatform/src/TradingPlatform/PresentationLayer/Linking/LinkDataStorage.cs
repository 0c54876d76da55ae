/*
 * Keeps one shared value per linking scope and counts how many templates use each scope. The
 * scopes are fixed at construction, and a scope's value is cleared when its last template
 * detaches.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer.Linking;

internal class LinkDataStorage
{
    private readonly IDictionary<LinkingScope, object> data;
    private readonly IDictionary<LinkingScope, int> templateCounts;

    public LinkDataStorage(
        IReadOnlyCollection<LinkingScope> linkingScopes)
    {
        data = linkingScopes.ToDictionary(s => s, _ => (object)null!);
        templateCounts = linkingScopes.ToDictionary(s => s, _ => 0);
    }

    /// <summary>
    /// Returns true for every scope given to the constructor, even while its value is still null.
    /// </summary>
    public bool TryGet(LinkingScope scope, out object value)
    {
        return data.TryGetValue(scope, out value);
    }

    internal void Set(LinkingScope scope, object value)
    {
        // An updatable value already stored is updated in place rather than replaced, so code
        // holding that object sees the change.
        if (data[scope] is IUpdatableLinkingArgument linkingData)
        {
            linkingData.Update(value);
            return;
        }

        data[scope] = value;
    }

    internal void AttachTemplate(LinkingScope e)
    {
        // A scope not passed to the constructor throws KeyNotFoundException.
        templateCounts[e]++;
    }

    internal void DetachTemplate(LinkingScope e)
    {
        templateCounts[e]--;

        // The value is cleared only when a detach brings the count to exactly zero, for example 2
        // attaches then 2 detaches.
        if (templateCounts[e] == 0)
        {
            data[e] = null;
        }
    }
}
