/*
 * Holds a tool's mouse-drag state: flags, an event count, previous positions and a translate start
 * point. The constructor starts ScrollToGoalIndex at -1 and FirstPointActive as true.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public partial class Movement
{
    internal bool LineMoving;
    internal bool FirstPointActive;
    internal int MouseEventsCount;
    internal int PrevX { get; set; }
    internal bool IsPeriodChanged;
    internal int ScrollToGoalIndex;
    public double[][] PrevScreenPoints;
    internal Point TranslateStart;

    internal Movement()
    {
        this.ScrollToGoalIndex = -1;
        this.FirstPointActive = true;
    }
}
