using System.Collections;

namespace TradingPlatform.BusinessLayer;

/// <summary>The assignments of sessions templates; every change is told through <see cref="Updated"/>.</summary>
public sealed class CustomSessionsAssignments : IEnumerable<CustomSessionsAssignment>
{
    private readonly List<CustomSessionsAssignment> items = new();

    public event EventHandler<CustomSessionEventArgs> Updated;

    public void Add(CustomSessionsAssignment assignment)
    {
        if (assignment == null)
            return;
        lock (this.items)
            this.items.Add(assignment);
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Added, assignment.Container, assignment));
    }

    /// <summary>Takes <paramref name="assignment"/>'s values into the assignment of that id.</summary>
    public void Edit(string uniqueId, CustomSessionsAssignment assignment)
    {
        CustomSessionsAssignment held;
        lock (this.items)
            held = this.items.FirstOrDefault(a => a.UniqueId == uniqueId);
        if (held == null || assignment == null)
            return;
        held.ContainerId = assignment.ContainerId;
        held.ConnectionId = assignment.ConnectionId;
        held.ExchangeId = assignment.ExchangeId;
        held.SymbolId = assignment.SymbolId;
        held.IsActive = assignment.IsActive;
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Updated, held.Container, held));
    }

    public void Delete(string uniqueId)
    {
        CustomSessionsAssignment held;
        lock (this.items)
        {
            held = this.items.FirstOrDefault(a => a.UniqueId == uniqueId);
            if (held == null)
                return;
            this.items.Remove(held);
        }
        this.Updated?.Invoke(this, new CustomSessionEventArgs(EntityLifecycle.Removed, held.Container, held));
    }

    /// <summary>
    /// The template of the active assignment that fits the symbol best: one made for the symbol, else for its
    /// exchange, else for its connection; null where none fits.
    /// </summary>
    public ISessionsContainer Find(string connectionId, string exchangeId, string symbolId)
    {
        List<CustomSessionsAssignment> active;
        lock (this.items)
            active = this.items.Where(a => a.IsActive && a.ConnectionId == connectionId).ToList();
        var match = active.FirstOrDefault(a => a.SymbolId != null && a.SymbolId == symbolId)
            ?? active.FirstOrDefault(a => a.SymbolId == null && a.ExchangeId != null && a.ExchangeId == exchangeId)
            ?? active.FirstOrDefault(a => a.SymbolId == null && a.ExchangeId == null);
        return match?.Container;
    }

    public IEnumerator<CustomSessionsAssignment> GetEnumerator()
    {
        lock (this.items)
            return this.items.ToList().GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
