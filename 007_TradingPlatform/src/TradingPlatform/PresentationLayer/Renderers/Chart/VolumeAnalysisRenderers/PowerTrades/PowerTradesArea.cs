/*
 * Holds chart areas built from power-trades history items, each with a set name and index,
 * selection and hover flags, ratios, a rectangle and a collider. TradesAreasData collects these
 * areas and keeps the largest cumulative volume among them.
 */
using TradingPlatform.BusinessLayer.PowerTrades;
using PowerTradesColliders;


namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

public class TradesAreasData
{
    public readonly List<PowerTradesArea> areaCollection = [];
    public double MaxCumulative { get; private set; }

    public void AddArea(PowerTradesArea area)
    {
        if(area is null)
        {
            return;
        }

        areaCollection.Add(area);

        // MaxCumulative starts at 0, so areas with zero or negative cumulative volume never raise
        // it.
        if(MaxCumulative < area.Data.CumulativeVolume)
        {
            MaxCumulative = area.Data.CumulativeVolume;
        }
    }

    public void Clear()
    {
        // Resetting the maximum together with the list keeps it matched to the areas that remain.
        MaxCumulative = 0;
        areaCollection.Clear();
    }
}

public class PowerTradesArea
{
    public int IndexSet { get; private set; }
    public string NameSet { get; private set; }
    public IPowerTradesHistoryItem Data { get { return this.m_data; } }
    public bool IsSelected { get; internal set; }
    public bool IsHovered { get; internal set; }
    public double Leve2RatioPercent { get; internal set; }
    public double AskBidRatioPercent { get; internal set; }

    private readonly IPowerTradesHistoryItem m_data;

    internal RectangleF m_rectangle;

    /// <summary>
    /// The constructor does not set this, so it stays null until other code assigns it.
    /// </summary>
    internal IPowerTradesCollider m_collider;

    public PowerTradesArea(IPowerTradesHistoryItem itemPowerTrades, string nameSet, int indexSet)
    {
        m_data = itemPowerTrades;
        NameSet = nameSet;
        IndexSet = indexSet;
    }

    internal void SetRectangle(float x, float y, float width, float height)
    {
        m_rectangle.X = x;
        m_rectangle.Y = y;
        m_rectangle.Width = width;
        m_rectangle.Height = height;
    }
}
