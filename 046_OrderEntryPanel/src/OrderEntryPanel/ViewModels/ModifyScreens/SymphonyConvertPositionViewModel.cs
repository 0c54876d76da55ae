/*
 * Convert-position screen built on ClosePositionViewModel. It adds a bindable product code and
 * names it in the confirmation header. On submit it sends a custom conversion request with the
 * position, lot quantity and product to the symbol's connection.
 */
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

        private protected override void SubmitAction()
        {
            // The values are copied into locals before Task.Run, so the background request uses
            // them as they were at submission.
            var quantityInLots = this.GetQuantityInLots();
            var symbol = this.Symbol;
            var position = this.Position;
            var productCode = this.Product;
            Task.Run(() =>
            {
                Core.Instance.SendCustomRequest(symbol.ConnectionId, new ConvertPositionRequestParameters
                {
                    Position = position,
                    CloseQuantity = quantityInLots,
                    ProductCode = productCode
                });
            });
        }
    }
}
