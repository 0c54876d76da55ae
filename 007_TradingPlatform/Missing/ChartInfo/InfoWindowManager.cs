// Chart info area: the info window's placement contract under the name the cluster chart's
// ClusterInfoWindowManager derives from (absent from the repository). It is the placement calculator 난.IInfoWindowPlacement the info
// window renderer drives (mouse positions; UpdateInfoWindowDocking is the calculator's 낿: new bounds and docking).
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow
{
    internal interface InfoWindowManager : 난.IInfoWindowPlacement
    {
        InfoWindowDockingType UpdateInfoWindowDocking(ref Rectangle currentLocation, InfoWindowDockingType currentAction, Rectangle previousLocation, Rectangle actualLocation);

        InfoWindowDockingType 난.IInfoWindowPlacement.낿(ref Rectangle bounds, InfoWindowDockingType docked, Rectangle designRect, Rectangle contentRect)
            => this.UpdateInfoWindowDocking(ref bounds, docked, designRect, contentRect);
    }
}
