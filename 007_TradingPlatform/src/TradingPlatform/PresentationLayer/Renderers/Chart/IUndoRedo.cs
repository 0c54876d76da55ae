/*
 * Undo and redo operations, each with a check on whether it can be done.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IUndoRedo
    {
        bool CanUndo();
        void Undo();
        bool CanRedo();
        void Redo();
    }
}
