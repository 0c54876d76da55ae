namespace StreamConnectionManager.Abstractions;

/// <summary>
/// Receives the manager's and adapters' diagnostic lines.
/// </summary>
public interface IDebugLogger
{
    void Log(string message);
}
