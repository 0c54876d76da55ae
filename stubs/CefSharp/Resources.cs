// Stand-in for CefSharp's in-memory resource handlers: a factory that answers registered URLs with registered bytes
// and the MIME type table.
namespace CefSharp;

public interface IResourceRequestHandlerFactory
{
    bool HasHandlers { get; }
}

public class ResourceRequestHandlerFactory : IResourceRequestHandlerFactory
{
    private readonly Dictionary<string, (byte[] Data, string MimeType)> handlers = new(StringComparer.OrdinalIgnoreCase);

    public bool HasHandlers => handlers.Count > 0;

    public bool RegisterHandler(string url, byte[] data, string mimeType = "text/html", bool oneTimeUse = false)
    {
        handlers[url] = (data, mimeType);
        return true;
    }

    public bool UnregisterHandler(string url) => handlers.Remove(url);

    /// <summary>The bytes and MIME type registered for url, or false.</summary>
    public bool TryGetResource(string url, out byte[] data, out string mimeType)
    {
        if (handlers.TryGetValue(url, out var r))
        {
            data = r.Data;
            mimeType = r.MimeType;
            return true;
        }
        data = null;
        mimeType = null;
        return false;
    }
}

public static class ResourceHandler
{
    private static readonly Dictionary<string, string> mimeTypes = new(StringComparer.OrdinalIgnoreCase)
    {
        [".html"] = "text/html", [".htm"] = "text/html", [".css"] = "text/css", [".js"] = "text/javascript",
        [".json"] = "application/json", [".png"] = "image/png", [".jpg"] = "image/jpeg", [".jpeg"] = "image/jpeg",
        [".gif"] = "image/gif", [".svg"] = "image/svg+xml", [".ico"] = "image/x-icon", [".woff"] = "font/woff",
        [".woff2"] = "font/woff2", [".ttf"] = "font/ttf", [".txt"] = "text/plain", [".xml"] = "text/xml",
    };

    /// <summary>The MIME type of an extension (with or without its dot); application/octet-stream when unknown.</summary>
    public static string GetMimeType(string extension)
    {
        if (string.IsNullOrEmpty(extension))
            return "application/octet-stream";
        if (!extension.StartsWith('.'))
            extension = "." + extension;
        return mimeTypes.TryGetValue(extension, out var type) ? type : "application/octet-stream";
    }
}
