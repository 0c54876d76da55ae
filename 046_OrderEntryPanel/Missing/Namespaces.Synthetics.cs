// a namespace the synthetics screen imports and uses nothing of (declared so the import resolves).
namespace PluginsContainerPlugin.Helpful { }
