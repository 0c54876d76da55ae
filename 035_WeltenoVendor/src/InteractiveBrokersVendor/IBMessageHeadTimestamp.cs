/*
 * Holds an unparsed head timestamp string, with the request id kept as its own field rather than
 * through the request-end base.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHeadTimestamp : IBMessage
    {
        public readonly int RequestId;
        public readonly string HeadTimestamp;

        public IBMessageHeadTimestamp(int requestId, string headTimestamp)
        {
            RequestId = requestId;
            HeadTimestamp = headTimestamp;
        }
    }
}
