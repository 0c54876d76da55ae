using StreamConnectionManager.Models;

namespace StreamConnectionManager.Business;

/// <summary>
/// Decides whether a dropped connection with this key is reconnected.
/// </summary>
public delegate bool IsReconnectionAllowedPredicate(StreamConnectionKey streamKey);
