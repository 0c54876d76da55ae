/*
 * Holds the reason text of a failed REST call.
 */
namespace DxFeedVendor.API.REST
{
    internal class DxFeedError
    {
        public string Reason { get; set; }

        public DxFeedError()
        {
        }
    }
}
