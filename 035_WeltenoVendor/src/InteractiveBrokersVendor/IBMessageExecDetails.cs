/*
 * Carries one execution and its contract, tagged through the base type with the id of the request
 * that produced it.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageExecDetails : IBMessageRequestEnd
    {
        public readonly Contract Contract;
        public readonly Execution Execution;

        public IBMessageExecDetails(int requestId, Contract contract, Execution execution) : base(requestId)
        {
            Contract = contract;
            Execution = execution;
        }
    }
}
