namespace TradingPlatform.BusinessLayer.Abstractions.Misc;

/// <summary>A named template an <see cref="Assignment"/> points at (e.g. a risk rules plan).</summary>
public interface IContainer
{
    string Id { get; }
    string Name { get; }
}
