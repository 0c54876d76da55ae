namespace LorneRix.API.REST.Contracts
{
    /// <summary>The common base of the REST envelopes (absent; OrdersResponse derives from it).</summary>
    internal class ResponseBase
    {
    }
}
