/*
 * Pairs a request id, held by the request-end base type, with the contract details returned for
 * that request.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageContractDetails : IBMessageRequestEnd
    {
        public readonly ContractDetails ContractDetails;

        public IBMessageContractDetails(int requestId, ContractDetails contractDetails) : base(requestId)
        {
            ContractDetails = contractDetails;
        }
    }
}
