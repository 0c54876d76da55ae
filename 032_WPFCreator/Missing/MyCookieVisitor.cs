// Missing from the repository: the cookie visitor NativeHTMLControl.GetCookies uses, written from its caller. It
// gathers the URL's cookies by name and hands them to the callback once the visit ends.
using CefSharp;

namespace WPFChromiumCreator;

internal sealed class MyCookieVisitor : ICookieVisitor
{
    private readonly Action<Dictionary<string, string>> callback;
    private readonly Dictionary<string, string> cookies = new();

    public MyCookieVisitor(Action<Dictionary<string, string>> callback) => this.callback = callback;

    public bool Visit(Cookie cookie, int count, int total, ref bool deleteCookie)
    {
        cookies[cookie.Name] = cookie.Value;
        return true;
    }

    public void Dispose() => callback?.Invoke(cookies);
}
