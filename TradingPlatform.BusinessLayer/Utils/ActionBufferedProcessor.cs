namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Runs pushed actions one after another, in push order, on one worker thread.</summary>
public partial class ActionBufferedProcessor : BufferedProcessor<Action>
{
    /// <summary>Actions pushed and not yet taken by the worker.</summary>
    public int BufferDepth => this.Count;

    protected override void Process(Action action) => action?.Invoke();
}
