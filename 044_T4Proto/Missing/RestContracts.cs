namespace LorneRix.API.REST.Contracts
{
    /// <summary>The common base of the REST envelopes (absent; OrdersResponse derives from it).</summary>
    internal class ResponseBase
    {
    }

    /// <summary>One order of an orders page (absent; the page's item type). Nothing reads its members.</summary>
    internal class OrderDto
    {
    }
}
