/*
 * Holds an exchange's one-character code, its MIC string and a description.
 */
namespace DxFeedVendor.API.Models
{
    internal class DxFeedExchange
    {
        public char Code { get; set; }
        public string MIC { get; set; }
        public string Description { get; set; }

        public DxFeedExchange()
        {
        }
    }
}
