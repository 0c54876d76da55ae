// Chart centre: the kinds of a TPO profile's marked levels (TPOChartRenderer), absent from the repository;
// members as the renderer names them: value-area high/low and lines, POC, the mid-point, singles, the open and close
// markers, the initial balance high/low/mid and its extensions (x1…x4, half steps _2).
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum ProfileLevelType
    {
        vh,
        vl,
        vap,
        vavl,
        poc,
        mdp,
        ss,
        txOpg,
        txClg,
        ibh,
        ibl,
        ibMd,
        ibx1,
        ibx1_2,
        ibx2,
        ibx2_2,
        ibx3,
        ibx3_2,
        ibx4,
        ibx4_2
    }
}
