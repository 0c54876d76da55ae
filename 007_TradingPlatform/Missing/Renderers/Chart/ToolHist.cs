// Chart centre: a histogram drawing's view (a volume profile over a drawn range), which takes the chart
// symbol's volume type before its settings open. Absent from the repository under this name: the view of the custom
// volume profile (src/VolumeProfileTools' CustomVolumeProfileToolView, not in the build) has this member.
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal interface ToolHist
    {
        SymbolVolumeType SymbolVolumeType { get; set; }
    }
}
