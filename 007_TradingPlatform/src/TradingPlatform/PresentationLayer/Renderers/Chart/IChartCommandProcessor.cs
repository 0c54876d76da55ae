/*
 * Runs chart commands and cancels them with a reason. It adds IUndoRedo's undo and redo and has a
 * switch that turns them on or off.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartCommandProcessor : IUndoRedo
    {
        bool IsUndoRedoAllowed { get; set; }

        void ExecuteCommand(IChartCommand command);

        bool Cancel(CancelReason reason);
    }
} 
