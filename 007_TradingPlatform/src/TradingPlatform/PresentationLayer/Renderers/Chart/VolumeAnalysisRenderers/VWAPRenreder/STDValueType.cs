/*
 * Units for VWAP deviation values, standard deviation or percentage, each with display text; the
 * enum is internal to its assembly.
 */
using System.ComponentModel;
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    [Obfuscation(Exclude = true)]
    internal enum STDValueType
    {
        [Description("Standard deviation")]
        STD,

        [Description("Percentage")]
        Percentage
    }
}
