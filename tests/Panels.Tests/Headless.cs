using System.Reflection;
using TradingPlatform.PresentationLayer.Plugins;

// The panels share one core and draw through GDI+, whose Linux library is not safe for two tables made at once.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Panels.Tests;

/// <summary>
/// Test harness in place of 032's window and browser and 037's host: any interface member answers a default (an
/// interface or plain-class result is another headless object or a new instance), the browser keeps the element handlers the panel registers so a test
/// can click, a page query is answered with no value, and a message box is answered Yes. Handlers of .NET events (a
/// browser control's loaded event) are kept for RaiseEvent, and the addresses a browser control loads are listed.
/// </summary>
public class Headless : DispatchProxy
{
    public readonly Dictionary<(string Id, string Event), JavaScriptHandler> Handlers = new();
    public readonly List<(string Id, HtmlAction Action, string Value)> Updates = new();
    public readonly Dictionary<string, Delegate> Events = new();
    public readonly List<string> Loads = new();
    public static readonly List<string> Messages = new();
    /// <summary>The application commands plugins send to the host (e.g. open a plugin).</summary>
    public static readonly List<ApplicationCommand> Commands = new();
    /// <summary>The screens the host keeps for the whole run (037's permanent plugins).</summary>
    public static readonly List<IPlugin> Screens = new();
    /// <summary>The host's setting values (037's SettingsManager in the program): no default symbol or account.</summary>
    public static readonly Dictionary<string, object> Settings = new() { ["IsDefaultSymbolEnable"] = false, ["IsDefaultAccountEnable"] = false };
    private readonly Dictionary<string, object> children = new();

    public static T Create<T>() where T : class => DispatchProxy.Create<T, Headless>();

    public static IApplication InstallApplication()
    {
        lock (Messages)
        {
            if (Application.Instance == null)
                typeof(Application).GetProperty(nameof(Application.Instance), BindingFlags.Public | BindingFlags.Static)!
                    .SetValue(null, Create<IApplication>());
            return Application.Instance!;
        }
    }

    /// <summary>Raises an element's event as the browser would (e.g. a button's click).</summary>
    public static void Raise(IHtmlBindable browser, string id, string eventName = "click", object args = null)
    {
        var handlers = ((Headless)(object)browser).Handlers;
        if (!handlers.TryGetValue((id, eventName), out var handler))
            throw new KeyNotFoundException($"{id} {eventName}; registered: " + string.Join(", ", handlers.Keys));
        handler(id, args);
    }

    /// <summary>Raises a .NET event of a headless object as the native control would (e.g. the browser's BrowserLoaded).</summary>
    public static void RaiseEvent(object target, string name, params object[] args)
    {
        Delegate handlers;
        lock (((Headless)target).Events)
            handlers = ((Headless)target).Events.GetValueOrDefault(name);
        handlers?.DynamicInvoke(args);
    }

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        switch (targetMethod.Name)
        {
            case string add when add.StartsWith("add_") && args is [Delegate added]:
                lock (this.Events)
                    this.Events[add[4..]] = Delegate.Combine(this.Events.GetValueOrDefault(add[4..]), added);
                return null;
            case string remove when remove.StartsWith("remove_") && args is [Delegate removed]:
                lock (this.Events)
                    this.Events[remove[7..]] = Delegate.Remove(this.Events.GetValueOrDefault(remove[7..]), removed);
                return null;
            case nameof(IHTMLNativeControl.LoadHTML):
                lock (this.Loads)
                    this.Loads.Add((string)args[0]);
                return null;
            case nameof(IHtmlBindable.AddEventHandler):
                lock (this.Handlers)
                    this.Handlers[((string)args[0], (string)args[1])] = (JavaScriptHandler)args[2];
                return null;
            case nameof(IHtmlBindable.UpdateHtml) when args.Length == 3 && args[2] is string or null:
                lock (this.Updates)
                    this.Updates.Add(((string)args[0], (HtmlAction)args[1], (string)args[2]));
                return null;
            case nameof(INotificator.ShowMessageBox):
                var box = (MessageBoxParameters)args[0];
                lock (Messages)
                    Messages.Add(box.Message);
                box.Callback?.Invoke(MessageBoxResult.Yes);
                return null;
            case "get_" + nameof(IApplication.Screens):
                lock (Screens)
                    return Screens.ToArray();
            case nameof(IApplication.SendCommand):
                lock (Commands)
                    Commands.Add((ApplicationCommand)args[0]);
                return null;
            case nameof(ISettingsProvider.GetSettingValue) when args.Length == 1:
                lock (Settings)
                    return Settings.GetValueOrDefault((string)args[0]);
            case nameof(ISettingsProvider.SetSettingValue):
                lock (Settings)
                    Settings[(string)args[0]] = args[1];
                return null;
            case nameof(IHtmlBindable.GetHtmlValue):
                return new NativeJavascriptResponse();   // the browser answers every query (032's: no value while it is not ready)
            case nameof(INativeDispatcher.Invoke):
            case nameof(INativeDispatcher.InvokeAsync):
                return args[0] is Delegate work ? work.DynamicInvoke() : null;
        }
        var type = targetMethod.ReturnType;
        bool creatable = type.IsClass && !type.IsAbstract && type != typeof(string) && type.GetConstructor(Type.EmptyTypes) != null;
        if ((type.IsInterface || creatable) && targetMethod.Name.StartsWith("get_"))
        {
            lock (this.children)
            {
                if (!this.children.TryGetValue(targetMethod.Name, out var child))
                    this.children[targetMethod.Name] = child = type.IsInterface
                        ? typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!.MakeGenericMethod(type, typeof(Headless)).Invoke(null, null)
                        : Activator.CreateInstance(type);
                return child;
            }
        }
        return type.IsValueType && type != typeof(void) ? Activator.CreateInstance(type) : null;
    }
}
