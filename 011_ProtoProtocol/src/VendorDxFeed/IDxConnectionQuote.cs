/*
 * Describes a quote connection that has a name and looks up a contract response either by name or
 * by numeric id, with a cancellation token for the call.
 */
using System.Threading;

namespace VendorDxFeed
{
    internal interface IDxConnectionQuote
    {
        /// <summary>
        /// Connection name.
        /// </summary>
        string ConnectionName { get; }
        ProtoProtocol.ContractRespMsg GetContractResp(string name, CancellationToken token, out string error);
        ProtoProtocol.ContractRespMsg GetContractResp(long id, CancellationToken token, out string error);
    }
}
