using System;
using System.Drawing;
using System.Reflection;
using TradingPlatform.PresentationLayer.Plugins;

namespace PlatformHost.Tests;

// Test harness in place of 032's WPF window factory (it does not run on Linux): a dispatcher that runs its work at
// once, one 1920x1080 screen, and default answers for the rest of the factory and the control-center panel.
public class HeadlessWindows : DispatchProxy
{
    public static T Create<T>() where T : class => DispatchProxy.Create<T, HeadlessWindows>();

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        switch (targetMethod.Name)
        {
            case nameof(INativeWindowFactory.CreateNativeDispatcher):
                return Create<INativeDispatcher>();
            case "get_Screen":
                return Create<INativeScreens>();
            case "get_PrimaryScreen":
                return Screen();
            case "get_AllScreens":
                return new[] { Screen() };
            case nameof(INativeDispatcher.Invoke):
            case nameof(INativeDispatcher.InvokeAsync):
                return ((Delegate)args[0]).DynamicInvoke();
        }
        var type = targetMethod.ReturnType;
        return type.IsValueType && type != typeof(void) ? Activator.CreateInstance(type) : null;
    }

    private static NativeScreen Screen() => new() { Bounds = new Rectangle(0, 0, 1920, 1080), WorkingArea = new Rectangle(0, 0, 1920, 1040) };
}
