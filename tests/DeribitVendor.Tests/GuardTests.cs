using System.Diagnostics;

namespace DeribitVendor.Tests;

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

        // DeribitVendor's static constructor (SignatureCheck.EnsureSigned, src/_/DeribitVendorBase.cs): this build's files carry no Authenticode signature.
        Assert.True(child.ExitCode == 0, await error);
        Assert.DoesNotContain(Program.ListedText, await output);
    }
}
