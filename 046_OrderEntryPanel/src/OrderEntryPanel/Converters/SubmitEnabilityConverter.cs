/*
 * Decides whether submit is enabled from the binding source, a MultipleOrderEntryViewModel: true
 * only while no order is being modified and at least one order is selected; other sources fail.
 */
using OrderEntryPanel.ViewModels;
using System;
using System.Linq;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.Converters
{
    class SubmitEnabilityConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;
            if (source is not MultipleOrderEntryViewModel viewModel)
            {
                return false;
            }

            convertedValue = CheckIsEnabled(viewModel);
            return true;
        }

        /// <summary>
        /// SubmitOcoEnabilityConverter overrides this and calls it first as its base check.
        /// </summary>
        private protected virtual bool CheckIsEnabled(MultipleOrderEntryViewModel viewModel)
            => viewModel.ModifyingOrder is null && viewModel.SelectedOrders.Any();
    }
}
