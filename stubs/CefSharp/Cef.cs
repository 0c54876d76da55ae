// Stand-in for CefSharp's process-wide entry point (Cef), its settings and the global cookie store. No browser
// engine runs: Initialize records the settings, the cookie manager keeps cookies in memory by URL.
namespace CefSharp;

public enum LogSeverity { Default = 0, Verbose = 1, Info = 2, Warning = 3, Error = 4, Fatal = 5, Disable = 99 }

public class CefSettings
{
    public IDictionary<string, string> CefCommandLineArgs { get; } = new Dictionary<string, string>();
    public LogSeverity LogSeverity { get; set; }
    public string LogFile { get; set; }
    public string BrowserSubprocessPath { get; set; }
    public string RootCachePath { get; set; }
    public bool ChromeRuntime { get; set; }

    /// <summary>Adds the switches for fastest off-screen rendering (one frame source, no GPU compositing).</summary>
    public void SetOffScreenRenderingBestPerformanceArgs()
    {
        CefCommandLineArgs["disable-gpu-compositing"] = "1";
        CefCommandLineArgs["enable-begin-frame-scheduling"] = "1";
        CefCommandLineArgs["disable-gpu-vsync"] = "1";
    }
}

public static class Cef
{
    private static readonly CookieManager cookieManager = new();

    public static bool IsInitialized { get; private set; }
    public static CefSettings Settings { get; private set; }

    public static bool Initialize(CefSettings settings)
    {
        if (IsInitialized)
            throw new InvalidOperationException("Cef can only be initialized once per process.");
        Settings = settings;
        IsInitialized = true;
        return true;
    }

    public static ICookieManager GetGlobalCookieManager() => cookieManager;
}

public class Cookie
{
    public string Name { get; set; }
    public string Value { get; set; }
    public string Domain { get; set; }
    public string Path { get; set; }
}

public interface ICookieVisitor : IDisposable
{
    bool Visit(Cookie cookie, int count, int total, ref bool deleteCookie);
}

public interface ICookieManager
{
    bool VisitUrlCookies(string url, bool includeHttpOnly, ICookieVisitor visitor);
    Task<int> DeleteCookiesAsync(string url = null, string name = null);
    bool SetCookie(string url, Cookie cookie);
}

public static class CookieManagerExtensions
{
    public static bool DeleteCookies(this ICookieManager manager, string url = null, string name = null)
    {
        manager.DeleteCookiesAsync(url, name);
        return true;
    }
}

internal sealed class CookieManager : ICookieManager
{
    private readonly List<(string Url, Cookie Cookie)> cookies = new();

    public bool VisitUrlCookies(string url, bool includeHttpOnly, ICookieVisitor visitor)
    {
        List<(string Url, Cookie Cookie)> match;
        lock (cookies)
            match = cookies.Where(c => c.Url == url).ToList();
        for (int i = 0; i < match.Count; i++)
        {
            bool delete = false;
            bool more = visitor.Visit(match[i].Cookie, i, match.Count, ref delete);
            if (delete)
                lock (cookies)
                    cookies.Remove(match[i]);
            if (!more)
                break;
        }
        visitor.Dispose();
        return true;
    }

    public Task<int> DeleteCookiesAsync(string url = null, string name = null)
    {
        lock (cookies)
            return Task.FromResult(cookies.RemoveAll(c => (url == null || c.Url == url) && (name == null || c.Cookie.Name == name)));
    }

    public bool SetCookie(string url, Cookie cookie)
    {
        lock (cookies)
        {
            cookies.RemoveAll(c => c.Url == url && c.Cookie.Name == cookie.Name);
            cookies.Add((url, cookie));
        }
        return true;
    }
}
