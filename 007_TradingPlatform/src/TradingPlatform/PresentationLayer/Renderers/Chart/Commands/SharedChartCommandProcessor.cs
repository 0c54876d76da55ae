/*
 * Every instance forwards to one static ChartCommandProcessor, so all charts using this class
 * share one undo/redo history, one long-running command slot and one IsUndoRedoAllowed flag.
 * Setting the flag through any instance changes it for all of them.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands
{
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal class SharedChartCommandProcessor : IChartCommandProcessor, IUndoRedo
    {
        /// <summary>
        /// Built once in the static constructor and never replaced.
        /// </summary>
        private static readonly ChartCommandProcessor processor;

        static SharedChartCommandProcessor()
        {
            processor = new ChartCommandProcessor();
        }

        // Properties

        public bool IsUndoRedoAllowed
        {
            get
            {
                return processor.IsUndoRedoAllowed;
            }
            set
            {
                processor.IsUndoRedoAllowed = value;
            }
        }

        // Constructors

        public SharedChartCommandProcessor() { }

        // Public & internal methods

        public void ExecuteCommand(IChartCommand command) => processor.ExecuteCommand(command);

        public bool Cancel(CancelReason reason) => processor.Cancel(reason);

        public bool CanUndo() => processor.CanUndo();

        public void Undo() => processor.Undo();

        public bool CanRedo() => processor.CanRedo();

        public void Redo() => processor.Redo();
    }
}
