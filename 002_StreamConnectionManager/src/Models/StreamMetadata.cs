/*
 * Describes a stream; only Arguments stays settable after construction, unlike Name and Topic.
 */
namespace StreamConnectionManager.Models;

public record StreamMetadata
{
    public string Name { get; init; }
    public string Arguments { get; set; }
    public string Topic { get; init; }
}
