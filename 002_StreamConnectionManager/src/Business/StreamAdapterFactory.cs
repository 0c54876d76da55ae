using StreamConnectionManager.Abstractions;

namespace StreamConnectionManager.Business;

/// <summary>
/// Creates the adapter for a new connection; the argument is the connection key's topic.
/// </summary>
public delegate IStreamConnectionAdapter StreamAdapterFactory(string topic);
