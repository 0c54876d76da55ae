/*
 * A binding converter that builds a symbol lookup filtration from the assignment view model it is
 * bound to, narrowing symbols to the selected connection and exchange. The incoming value is
 * ignored; only the source's ConnectionId and Exchange are read.
 */
using System;
using CustomSessionsManagerScreen.CustomSessionsAssignmentScreen;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.Misc
{
    internal class SymbolFiltrationConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            // For any other source type the conversion fails, with a null result.
            if (source is not CustomSessionsAssignmentViewModel assignment)
            {
                return false;
            }

            // With neither a connection nor an exchange selected, the conversion succeeds with
            // null rather than an empty filtration.
            if (assignment.ConnectionId == null && assignment.Exchange == null)
            {
                convertedValue = null;
                return true;
            }

            var filtration = new SymbolLookupViewControllerFiltration()
            {
                FiltrationType = SymbolLookupViewControllerFiltrationType.Contains
            };

            // Each criterion is added only when it is set. Choosing just an exchange gives a
            // filtration with one exchange name and no connection list.
            if (assignment.ConnectionId != null)
            {
                filtration.ConnectionIds = new() { assignment.ConnectionId };
            }

            if (assignment.Exchange != null)
            {
                filtration.ExchangesNames = new() { assignment.Exchange.ExchangeName };
            }

            convertedValue = filtration;
            return true;
        }
    }
}
