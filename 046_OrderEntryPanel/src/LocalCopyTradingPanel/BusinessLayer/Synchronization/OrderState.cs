/*
 * Records which statuses an order has passed through as flags. IsPartialFilled, IsFilled and
 * IsCancelled stay set once set. IsOpened is cleared by Filled, Cancelled and Rejected, and all
 * other statuses are ignored.
 */
namespace LocalCopyTradingPanel.BusinessLayer.Synchronization
{
	using TradingPlatform.BusinessLayer;

	public class OrderState
	{
		public bool IsOpened { get; private set; }

		public bool IsPartialFilled { get; private set; }

		public bool IsFilled { get; private set; }

		public bool IsCancelled { get; private set; }

		public void Update(OrderStatus status)
		{
			switch (status)
			{
				case OrderStatus.Opened:
					this.IsOpened = true;
					break;
				case OrderStatus.PartialFilled:
					this.IsPartialFilled = true;
					break;
				case OrderStatus.Filled:
					this.IsFilled = true;
					this.IsOpened = false;
					break;
				case OrderStatus.Cancelled:
					this.IsCancelled = true;
					this.IsOpened = false;
					break;
				case OrderStatus.Rejected:
					this.IsOpened = false;
					break;
				default:
					break;
			}
		}
	}
}
