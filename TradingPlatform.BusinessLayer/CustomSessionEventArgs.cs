namespace TradingPlatform.BusinessLayer;

/// <summary>A change of a sessions template (<see cref="Container"/>) or of an assignment of a template (<see cref="Assignment"/>).</summary>
public class CustomSessionEventArgs : EventArgs
{
    public EntityLifecycle Lifecycle { get; }
    public ISessionsContainer Container { get; }
    public CustomSessionsAssignment Assignment { get; }

    public CustomSessionEventArgs(EntityLifecycle lifecycle, ISessionsContainer container, CustomSessionsAssignment assignment = null)
    {
        this.Lifecycle = lifecycle;
        this.Container = container;
        this.Assignment = assignment;
    }
}
