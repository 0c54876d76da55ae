// The contract-details request RequestContractFromServer returns: it gathers the gateway's details for one request id
// until the end message (isFinish) or an error for that id.
using IBApi;

namespace InteractiveBrokersVendor;

internal sealed class IBContractRequestWaiter
{
    private readonly ManualResetEventSlim done = new(false);

    public List<ContractDetails> Response { get; } = new();
    public bool isFinish { get; private set; }
    public string Error { get; private set; }

    public void Add(ContractDetails details)
    {
        lock (Response)
            Response.Add(details);
    }

    public void Finish(string error = null)
    {
        Error = error;
        isFinish = error == null;
        done.Set();
    }

    public bool Wait(TimeSpan timeout, CancellationToken token)
    {
        try { return done.Wait(timeout, token); }
        catch (OperationCanceledException) { return false; }
    }
}
