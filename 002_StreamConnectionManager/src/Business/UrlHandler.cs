using StreamConnectionManager.Models;

namespace StreamConnectionManager.Business;

/// <summary>
/// Rewrites the configured endpoint for one connection key before its arguments are appended.
/// </summary>
public delegate string UrlHandler(string url, StreamConnectionKey streamKey);
