using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.ViewModels.ModifyScreens
{
    public class SymphonyConvertPositionViewModel : ClosePositionViewModel
    {
        private string product;

        [BindableAttribute("Product")]
        public string Product
        {
            get => this.product;
            set => this.SetValue(ref this.product, value);
        }

        private protected override string ConfirmationHeaderText => "Convert position to " + this.Product + ".";

        /// <summary>
        /// Quantity is read on the calling thread before the request is queued, so later edits on
        /// the screen do not change what is sent.
        /// </summary>
        private protected override void SubmitAction()
        {
            var quantityInLots = this.GetQuantityInLots();
            // Sent on a worker thread so the custom request does not block the UI.
            Task.Run(() =>
            {
                Core.Instance.SendCustomRequest(Symbol.ConnectionId, new ConvertPositionRequestParameters
                {
                    Position = Position,
                    CloseQuantity = quantityInLots,
                    ProductCode = Product
                });
            });
        }
    }
}
