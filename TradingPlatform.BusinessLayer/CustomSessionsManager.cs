using System.Collections;

namespace TradingPlatform.BusinessLayer;

/// <summary>The sessions templates kept by the program, found by id.</summary>
public sealed partial class CustomSessionsManager : IEnumerable<ISessionsContainer>
{
    private readonly List<ISessionsContainer> containers = new();

    /// <summary>The template of that id, or null.</summary>
    public ISessionsContainer this[string id]
    {
        get
        {
            lock (this.containers)
                return this.containers.FirstOrDefault(c => c.Id == id);
        }
    }

    public IEnumerator<ISessionsContainer> GetEnumerator()
    {
        lock (this.containers)
            return this.containers.ToList().GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
