namespace TradingPlatform.BusinessLayer;

/// <summary>What an indicator's OnUpdate is called for.</summary>
public class UpdateArgs
{
    public UpdateReason Reason { get; }

    public UpdateArgs(UpdateReason reason)
    {
        this.Reason = reason;
    }
}
