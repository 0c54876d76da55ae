/*
 * Enables OCO submission on top of the basic submit check. The selected orders that are not market
 * orders must number more than one, and every connection they use must pass the platform's "Allow
 * group orders" rule.
 */
using OrderEntryPanel.Models.SavedOrders;
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.Converters
{
    class SubmitOcoEnabilityConverter : SubmitEnabilityConverter
    {
        private protected override bool CheckIsEnabled(ViewModels.MultipleOrderEntryViewModel viewModel)
        {
            if (!base.CheckIsEnabled(viewModel))
            {
                return false;
            }

            var marketOrders = viewModel.SelectedOrders
                .Where(r => r.OrderTypeId != OrderType.Market)
                .ToArray();

            // All is true for an empty set, so the length check below is what rejects zero or one
            // such order; e.g. one limit order plus one market order gives false.
            var isOcoAllowedForOrdersConnections = marketOrders
                .GroupBy(r => r.ConnectionId)
                .All(c => IsOcoAllowed(c.Key));
                
            return isOcoAllowedForOrdersConnections && marketOrders.Length > 1;
        }

        private static bool IsOcoAllowed(string connectionId)
        {
            // Any exception from the connection lookup or the rule check counts as not allowed.
            try
            {
                var connection = Core.Instance.Connections[connectionId];
                var isAllowed = Core.Instance.RulesManager.IsAllowed("Allow group orders", connection.Id);
                return isAllowed.Status == TradingOperationStatus.Success;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
