using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Console.Tests;

/// <summary>The backtest console started as a child process, as its client starts it.</summary>
internal sealed class ConsoleProcess : IDisposable
{
    private readonly StringBuilder output = new();
    public Process Process { get; }

    public ConsoleProcess(params string[] args)
    {
        var info = new ProcessStartInfo("dotnet")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            WorkingDirectory = AppContext.BaseDirectory
        };
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "Console.StarterNew.dll"));
        foreach (var arg in args)
            info.ArgumentList.Add(arg);

        this.Process = Process.Start(info);
        this.Process.OutputDataReceived += (_, e) => { lock (this.output) this.output.AppendLine(e.Data); };
        this.Process.ErrorDataReceived += (_, e) => { lock (this.output) this.output.AppendLine(e.Data); };
        this.Process.BeginOutputReadLine();
        this.Process.BeginErrorReadLine();
    }

    public string Output
    {
        get { lock (this.output) return this.output.ToString(); }
    }

    /// <summary>Waits until the output holds the text at least that many times.</summary>
    public bool WaitForOutput(string text, int times = 1, int timeoutMs = 60000)
    {
        var watch = Stopwatch.StartNew();
        while (watch.ElapsedMilliseconds < timeoutMs)
        {
            if (this.Output.Split(text).Length > times)
                return true;
            Thread.Sleep(50);
        }
        return false;
    }

    public static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    public void Dispose()
    {
        if (!this.Process.HasExited)
            this.Process.Kill(true);
        this.Process.Dispose();
    }
}
