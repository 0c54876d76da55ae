/*
 * Implemented by a node that reacts when it is expanded.
 */
namespace SymbolsLookupPlugin;

internal interface IExpandActionNode
{
    void OnNodeExpanded();
}
