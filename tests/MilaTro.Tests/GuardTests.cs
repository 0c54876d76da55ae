using System.Diagnostics;

namespace MilaTro.Tests;

public sealed class GuardTests
{
    [Fact]
    public async Task ListingConnections_EndsTheProgramAtTheGuard()
    {
        var start = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            WorkingDirectory = AppContext.BaseDirectory
        };
        start.ArgumentList.Add(typeof(Program).Assembly.Location);
        using var child = Process.Start(start)!;
        var output = child.StandardOutput.ReadToEndAsync();
        var error = child.StandardError.ReadToEndAsync();
        if (!child.WaitForExit(60_000))
        {
            child.Kill(entireProcessTree: true);
            Assert.Fail("the program did not end");
        }

        // The parts load and the vendor type is found; listing its connection runs MilaTro's static constructor, whose
        // AssemblyHelper.LoadAssemblyFile (049's signature guard) ends the program: this build's files are unsigned.
        Assert.True(child.ExitCode == 0, await error);
        var text = await output;
        Assert.Contains(Program.LoadedText, text);
        Assert.DoesNotContain(Program.ListedText, text);
    }
}
