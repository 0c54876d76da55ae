// Stand-in for CefSharp's .NET-object binding for page scripts: the repository asked for objects by name, the
// event that asks, and the camel-case name converter.
using CefSharp.JavascriptBinding;

namespace CefSharp
{
    public class BindingOptions
    {
        public static BindingOptions DefaultBinder => new BindingOptions();
    }

    public interface IJavascriptObjectRepository
    {
        IJavascriptNameConverter NameConverter { get; set; }
        event EventHandler<CefSharp.Event.JavascriptBindingEventArgs> ResolveObject;
        void Register(string name, object objectToBind, BindingOptions options = null);
        bool IsBound(string name);
    }

    internal sealed class JavascriptObjectRepository : IJavascriptObjectRepository
    {
        private readonly Dictionary<string, object> objects = new();

        public IJavascriptNameConverter NameConverter { get; set; }
        public event EventHandler<CefSharp.Event.JavascriptBindingEventArgs> ResolveObject;

        public void Register(string name, object objectToBind, BindingOptions options = null) => objects[name] = objectToBind;

        public bool IsBound(string name) => objects.ContainsKey(name);

        /// <summary>Asks the ResolveObject listeners for an object the page binds by name; gives it if one registered it.</summary>
        public object Resolve(string name)
        {
            if (!objects.ContainsKey(name))
                ResolveObject?.Invoke(this, new CefSharp.Event.JavascriptBindingEventArgs(this, name));
            return objects.TryGetValue(name, out var o) ? o : null;
        }
    }
}

namespace CefSharp.Event
{
    public class JavascriptBindingEventArgs : EventArgs
    {
        public JavascriptBindingEventArgs(IJavascriptObjectRepository objectRepository, string name)
        {
            ObjectRepository = objectRepository;
            ObjectName = name;
        }

        public IJavascriptObjectRepository ObjectRepository { get; }
        public string ObjectName { get; }
    }
}

namespace CefSharp.JavascriptBinding
{
    public interface IJavascriptNameConverter
    {
        string ConvertToJavascript(string name);
    }

    /// <summary>Member names as page scripts see them: the first letter lower-cased (OnEvent → onEvent).</summary>
    public class CamelCaseJavascriptNameConverter : IJavascriptNameConverter
    {
        public string ConvertToJavascript(string name)
            => string.IsNullOrEmpty(name) || char.IsLower(name[0]) ? name : char.ToLowerInvariant(name[0]) + name.Substring(1);
    }
}
