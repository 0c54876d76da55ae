/*
 * Bindable row model for one symbol mapping in a table: parent and child symbols, an enabled flag,
 * a loading flag and a delete command. Each property setter goes through SetValue under the name
 * given in its Bindable attribute. DeleteCommand can only be set during initialisation.
 */
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;
using System.Windows.Input;

namespace LocalCopyTradingPanel.Models;

public class SymbolMapModel : BindableEntity, ITableDataObject
{
    #region Fields

    private Symbol parentSymbol;
    private Symbol childSymbol;
    private bool enabled;
    private bool isLoading;

    #endregion Fields

    #region Properties

    [Bindable("parentSymbol")]
    public Symbol ParentSymbol
    {
        get => parentSymbol;
        set => SetValue(ref parentSymbol, value);
    }

    [Bindable("childSymbol")]
    public Symbol ChildSymbol
    {
        get => childSymbol;
        set => SetValue(ref childSymbol, value);
    }

    [Bindable("enabled")]
    public bool Enabled
    {
        get => enabled;
        set => SetValue(ref enabled, value);
    }

    [Bindable("isLoading")]
    public bool IsLoading
    {
        get => isLoading;
        set => SetValue(ref isLoading, value);
    }

    [Bindable("deleteCommand")]
    public ICommand DeleteCommand { get; init; }

    #endregion Properties


    #region Methods

    public override string ToString()
    {
        // Formats as flag, parent and child, for example "True - X : Y".
        return $"{Enabled} - {ParentSymbol} : {ChildSymbol}";
    }

    #endregion Methods


    #region Constructors

    public SymbolMapModel()
    {
    }

    #endregion Constructors
}
