namespace TradingPlatform.BusinessLayer;

public sealed partial class CustomSessionsManager
{
    /// <summary>A template was added, changed or removed.</summary>
    public event EventHandler<CustomSessionEventArgs> Updated;

    /// <summary>Which template serves which connection, exchange or symbol.</summary>
    public CustomSessionsAssignments Assignments { get; } = new();

    /// <summary>Takes <paramref name="container"/> in place of the template of that id and tells it.</summary>
    public void Edit(string id, ISessionsContainer container)
    {
        if (container == null)
            return;
        lock (this.containers)
        {
            this.containers.RemoveAll(c => c.Id == id);
            this.containers.Add(container);
        }
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Updated, container));
    }

    /// <summary>Removes the template of that id: its users are told first (Removing), then that it is gone.</summary>
    public void Delete(string id)
    {
        var container = this[id];
        if (container == null)
            return;
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Removing, container));
        lock (this.containers)
            this.containers.RemoveAll(c => c.Id == id);
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Removed, container));
    }

    private void OnAdded(ISessionsContainer container) => this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Added, container));
}
