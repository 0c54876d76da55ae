/*
 * Pairs a cell's view-controller factory delegate with the bindable entity it binds to.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Models;

public class ViewControllerTableCellData
{
    public CreateViewControllerFunc CreateViewControllerFunc { get; set; }

    public IBindableEntity BindingContext { get; set; }
}
