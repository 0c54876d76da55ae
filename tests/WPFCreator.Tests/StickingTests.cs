using WPFChromiumCreator;
using WPFCreator.WinAPI;

namespace WPFCreator.Tests;

// The snapping strategies move the rectangle the system proposes during a drag (WM_MOVING) onto an edge. These
// run the part's own rectangle moves of StickingStrategiesBase; the strategy itself is never constructed (that
// needs a WPF window).
public class StickingTests
{
    private sealed class Probe : StickingStrategiesBase
    {
        private Probe() : base(null) { }
        public static RECT MoveX(RECT r, int left) => OffsetRectX(r, left);
        public static RECT MoveY(RECT r, int top) => OffsetRectY(r, top);
        public static RECT Width(RECT r, int width) => SetWidth(r, width);
    }

    [Fact]
    public void SnappingToAScreenEdgeMovesTheRectangleAndKeepsItsSize()
    {
        // A 200x100 window dragged to (100, 50) snaps to the working area at (80, 0), as ScreenToolbarSticking does.
        var r = new RECT(100, 50, 300, 150);

        var moved = Probe.MoveY(Probe.MoveX(r, 80), 0);

        Assert.Equal(new RECT(80, 0, 280, 100), moved);
    }

    [Fact]
    public void SetWidthChangesOnlyTheRightEdge()
    {
        var r = new RECT(80, 0, 280, 100);

        Assert.Equal(new RECT(80, 0, 1999, 100), Probe.Width(r, 1919));
    }
}
