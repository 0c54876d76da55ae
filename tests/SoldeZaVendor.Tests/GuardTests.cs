using System.Diagnostics;

namespace SoldeZaVendor.Tests;

/// <summary>PrinoZo's static constructor ends the program: this build's files carry no Authenticode signature.</summary>
[Collection(SoldeZaCollection.Name)]
public sealed class GuardTests
{
    private readonly SoldeZaFixture fixture;

    public GuardTests(SoldeZaFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public async Task ListingConnections_EndsTheProgramAtTheGuard()
    {
        await AssertEndsAtGuard();
    }

    /// <summary>
    /// The server refuses the login; the implementation logs a failed request through PrinoZo.Log, which runs the
    /// vendor's guard, so a refused login ends the program (and is not testable in the test host).
    /// </summary>
    [Fact]
    public async Task RefusedLogin_EndsTheProgramAtTheGuard()
    {
        await AssertEndsAtGuard(fixture.Server.RestUrl, fixture.Server.WebSocketUrl, SoldeZaFixture.User, "other-password");
    }

    private static async Task AssertEndsAtGuard(params string[] args)
    {
        var start = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            WorkingDirectory = AppContext.BaseDirectory
        };
        start.ArgumentList.Add(typeof(Program).Assembly.Location);
        foreach (var arg in args)
            start.ArgumentList.Add(arg);
        using var child = Process.Start(start)!;
        var output = child.StandardOutput.ReadToEndAsync();
        var error = child.StandardError.ReadToEndAsync();
        if (!child.WaitForExit(60_000))
        {
            child.Kill(entireProcessTree: true);
            Assert.Fail("the program did not end");
        }

        Assert.True(child.ExitCode == 0, await error);
        Assert.DoesNotContain(Program.ResultText, await output);
    }
}
