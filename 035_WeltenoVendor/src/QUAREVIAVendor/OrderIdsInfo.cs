/*
 * Groups an order's identifiers: the three string ids can be set by any caller, while AccountId
 * and BracketsHash can be set only inside this assembly.
 */
namespace QUAREVIAVendor
{

    public class OrderIdsInfo
    {
        #region Properties

        public string OrderId { get; set; }

        public string ChainOrderId { get; set; }

        public string ClientOrderId { get; set; }

        public int AccountId { get; internal set; }

        public int BracketsHash { get; internal set; }

        #endregion
    }
}
