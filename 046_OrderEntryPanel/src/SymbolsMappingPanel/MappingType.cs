/*
 * Symbol mapping kinds: Simple, the default, or Custom.
 */
namespace SymbolsMappingPanel;

internal enum MappingType
{
    Simple,

    Custom
}
