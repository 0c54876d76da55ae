using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace BacktestVendors.Tests;

/// <summary>The backtest console (Console.StarterNew of a folder) started as a child process on 127.0.0.1.</summary>
internal sealed class ConsoleProcess : IDisposable
{
    private readonly StringBuilder output = new();
    public Process Process { get; }

    public ConsoleProcess(string folder, params string[] args)
    {
        var info = new ProcessStartInfo("dotnet")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            WorkingDirectory = folder
        };
        info.ArgumentList.Add(Path.Combine(folder, "Console.StarterNew.dll"));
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
            bool exited = this.Process.HasExited;
            if (this.Output.Split(text).Length > times)
                return true;
            if (exited)
            {
                this.Process.WaitForExit();
                return this.Output.Split(text).Length > times;
            }
            Thread.Sleep(50);
        }
        return false;
    }

    /// <summary>
    /// Starts the console on a free port of 127.0.0.1 and waits until it listens; a port that another process took
    /// between the probe and the console's bind is given up for another one.
    /// </summary>
    public static ConsoleProcess StartListening(out int port, string folder)
    {
        for (int attempt = 0; ; attempt++)
        {
            port = FreePort();
            var console = new ConsoleProcess(folder, "--address", "127.0.0.1", "--port", port.ToString());
            if (console.WaitForOutput("Waiting for a connection...", timeoutMs: 60000))
                return console;
            string output = console.Output;
            console.Dispose();
            if (attempt == 2)
                throw new InvalidOperationException("The console did not start listening: " + output);
        }
    }

    /// <summary>
    /// A copy of the console's own build folder (069's output of this configuration and target) with the strategy's
    /// assembly put beside it, as the README says.
    /// </summary>
    public static string CopyOwnFolderWith(System.Reflection.Assembly strategy)
    {
        var build = new DirectoryInfo(AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar));
        var own = Path.Combine(build.Parent.Parent.Parent.Parent.Parent.FullName, "069_ConsoleBusinessLayer", "bin", build.Parent.Name, build.Name);
        var folder = Path.Combine(Path.GetTempPath(), "console-" + Guid.NewGuid().ToString("N"));
        foreach (var file in Directory.EnumerateFiles(own, "*", SearchOption.AllDirectories))
        {
            var target = Path.Combine(folder, Path.GetRelativePath(own, file));
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Copy(file, target);
        }
        File.Copy(strategy.Location, Path.Combine(folder, Path.GetFileName(strategy.Location)));
        return folder;
    }

    private static int FreePort()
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
