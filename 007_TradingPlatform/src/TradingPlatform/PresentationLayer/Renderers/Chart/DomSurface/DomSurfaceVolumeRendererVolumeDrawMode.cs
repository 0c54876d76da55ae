/*
 * Ways the DOM surface volume renderer draws volume: combined, overlay, mirror or delta.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public enum DomSurfaceVolumeRendererVolumeDrawMode
    {
        Combined,
        Overlay,
        Mirror,
        Delta
    }

}
