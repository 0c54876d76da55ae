namespace TradingPlatform.BusinessLayer.Abstractions.Misc;

/// <summary>
/// A named template that assignments point at by id (e.g. a sessions template); templates order by name (a drop-down
/// item holds the template as its comparable value).
/// </summary>
public interface IContainer : IComparable
{
    string Id { get; }
    string Name { get; }

    int IComparable.CompareTo(object obj) => obj is IContainer other ? string.Compare(this.Name, other.Name, StringComparison.CurrentCulture) : 1;
}
