/*
 * Command that selects an overlay plate. It is offered only while the plate is not yet selected,
 * so once Execute sets Selected the item hides itself.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class SetActiveOverlayPlateChartCommand : IChartCommand
{
    private PlateOverlay _plateOverlay;

    public bool Visible
    {
        get
        {
            PlateOverlay plateOverlay = _plateOverlay;
            if (plateOverlay == null)
            {
                return false;
            }
            return !plateOverlay.Selected;
        }
    }

    public bool Enabled => _plateOverlay != null;

    public string VisualName => Strings.ActivateOverlayCaption();

    public SetActiveOverlayPlateChartCommand(PlateOverlay plateOverlay)
    {
        _plateOverlay = plateOverlay;
    }

    public void Execute()
    {
        _plateOverlay.Selected = true;
    }

    public void Dispose()
    {
        _plateOverlay = null;
    }
}
