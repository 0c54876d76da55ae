/*
 * Pairs one dependency model with the collection of symbol-map rows shown for it. Replacing the
 * collection goes through SetValue and so notifies bindings, while the dependency is fixed at
 * construction and only this class can reassign it.
 */
using System.Collections.ObjectModel;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace LocalCopyTradingPanel.Models;

internal class DependencySymbolsMapsModel(LocalCopyTradingDependencyModel dependencyModel) 
    : BindableEntity, ITableDataObject
{
    //
    // Fields
    //
    private ObservableCollection<DependencySymbolMapModel> maps;

    //
    // Properties
    //
    [Bindable("maps")]
    public ObservableCollection<DependencySymbolMapModel> Maps
    {
        get => maps;
        set => SetValue(ref maps, value);
    }
    public LocalCopyTradingDependencyModel DependencyModel { get; private set; } = dependencyModel;
}
