/*
 * How the standard deviation forward extension is drawn: not at all, as a line, as an area, or as
 * both, each with display text; the enum is internal to its assembly.
 */
using System.ComponentModel;
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    [Obfuscation(Exclude = true)]
    internal enum STDForwardExtensionsType
    {
        [Description("None")]
        None,

        [Description("Line")]
        Line,

        [Description("Area")]
        Area,

        [Description("Line + Area")]
        LineAndArea
    }
}
