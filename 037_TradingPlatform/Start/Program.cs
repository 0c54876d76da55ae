namespace TradingPlatform;

/// <summary>The platform's start: the host initializes on the WPF dispatcher's thread, which runs until the host closes.</summary>
public static class Program
{
    [STAThread]
    public static void Main()
    {
        // 032's windows and dispatcher work through the WPF application of this thread (Application.Current).
        var wpf = new System.Windows.Application { ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown };
        var platform = TradingPlatform.PresentationLayer.Application.Instance;
        platform.Closed += () => wpf.Dispatcher.InvokeAsync(wpf.Shutdown);
        wpf.Startup += (_, _) => platform.Initialize();
        wpf.Run();
    }
}
