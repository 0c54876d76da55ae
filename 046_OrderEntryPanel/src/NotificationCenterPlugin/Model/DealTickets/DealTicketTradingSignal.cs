/*
 * Wraps a trading signal as a notification ticket whose header and description come from the
 * signal's own text forms. Clicking it opens a signal details screen, and that screen's callback
 * opens an order entry panel for the same signal.
 */
extern alias Host;
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Application = Host::TradingPlatform.PresentationLayer.Application;

namespace NotificationCenterPlugin.Model.DealTickets;

internal sealed class DealTicketTradingSignal : DealTicket, IConnectionBindedObject, ICurrentSymbol
{
	private readonly TradingSignal tradingSignal;

	string IConnectionBindedObject.ConnectionId => ((BusinessObject)tradingSignal).ConnectionId;

	Symbol? ICurrentSymbol.CurrentSymbol
	{
		get
		{
			// Returns null when no symbol can be found for the signal.
			if (TradingSignalExtensions.TryFindSymbol(tradingSignal, out var symbol))
			{
				return symbol;
			}
			return null;
		}
		set
		{
		}
	}

	public DealTicketTradingSignal(TradingSignal tradingSignal)
	{
		this.tradingSignal = tradingSignal;
		base.Header = ((object)tradingSignal).ToString();
		base.Description = tradingSignal.Format();
		base.Type = DealTicketType.TradingSignalHit;
		base.CustomAction = delegate
		{
			// The signal is looked up again by Id when the ticket is clicked. If it is no longer
			// in the core's list, the click does nothing.
			TradingSignal signal = Core.Instance.TradingSignals.FirstOrDefault((TradingSignal s) => s.Id == this.tradingSignal.Id);
			if (signal != null)
			{
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = "TradingSignalDetailsScreen",
					Parameters = new PluginParameters("PARAMETER", signal).Add("CALLBACK", new Action<TradingSignal>(_ =>
					{
						Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
						{
							Name = "SingleOrderEntryPanel",
							Parameters = new PluginParameters("PARAMETER", signal)
						});
					}))
				});
			}
		};
	}
}
