// Stands in for the broker socket client library's reader signal: the reader raises it when decoded messages wait.
namespace IBApi;

public class EReaderMonitorSignal
{
    private readonly SemaphoreSlim signal = new(0);

    public void issueSignal() => signal.Release();

    public void waitForSignal() => signal.Wait();
}
