/*
 * Declares a plugin contract with a settable volume type, population and disposal.
 */
using TradingPlatform.BusinessLayer;

namespace VolumeAnalysisPlugin
{
    public interface IPluginType
    {
        SymbolVolumeType SymbolVolumeType { get; set; }

        void Populate();

        void Dispose();
    }
}
