using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace PresentationLayer.Tests;

/// <summary>The chart's command processor: commands run through it and are undone and redone in order.</summary>
public class ChartTests
{
    /// <summary>A chart command that adds a value to a list (as adding a drawing adds it to the chart's drawings).</summary>
    private sealed class AddValueCommand(List<int> values, int value) : IChartCommand, IUndoRedo
    {
        public bool Visible => true;
        public bool Enabled => true;
        public string VisualName => "Add";
        public void Execute() => values.Add(value);
        public bool CanUndo() => values.Contains(value);
        public void Undo() => values.Remove(value);
        public bool CanRedo() => !values.Contains(value);
        public void Redo() => values.Add(value);
        public void Dispose() { }
    }

    [Fact]
    public void Commands_are_undone_and_redone_and_a_new_command_drops_the_redo_branch()
    {
        var values = new List<int>();
        // The processor is internal to the library (each chart creates its own); it is used through its interface.
        var type = typeof(IChartCommandProcessor).Assembly.GetType("TradingPlatform.PresentationLayer.Renderers.Chart.Commands.ChartCommandProcessor");
        var processor = (IChartCommandProcessor)Activator.CreateInstance(type, nonPublic: true);
        processor.IsUndoRedoAllowed = true;

        processor.ExecuteCommand(new AddValueCommand(values, 1));
        processor.ExecuteCommand(new AddValueCommand(values, 2));
        Assert.Equal([1, 2], values);

        processor.Undo();
        processor.Undo();
        Assert.Empty(values);
        Assert.False(processor.CanUndo());

        processor.Redo();
        Assert.Equal([1], values);

        processor.ExecuteCommand(new AddValueCommand(values, 3));
        Assert.False(processor.CanRedo());
        processor.Undo();
        Assert.Equal([1], values);
    }
}
