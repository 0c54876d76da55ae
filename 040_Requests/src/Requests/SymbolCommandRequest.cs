#nullable enable

namespace Requests;

/// <summary>
/// Base for commands that name a symbol; they go out on Level1 unless a subclass overrides this.
/// </summary>
internal abstract class SymbolCommandRequest : CommandRequest
{
    public override FeedSocketType SocketType => FeedSocketType.Level1;

    /// <summary>Gets or sets the symbol.</summary>
    public string Symbol { get; set; }
}
