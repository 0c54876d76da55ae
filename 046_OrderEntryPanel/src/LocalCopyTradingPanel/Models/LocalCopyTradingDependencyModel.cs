/*
 * Bindable edit model for one copy-trading dependency: a connection, an account, an active flag, a
 * quantity mode with its multiplier, and its own symbol mapper. Setting ConnectionId looks up the
 * Connection in Core. Changing the Connection looks up an existing Account again through Core by
 * its info. Each setter stops early when SetValue reports that the value did not change, so
 * repeating a value triggers no lookup. One constructor starts empty with a mapper built over a
 * parent mapper, and the other copies an existing dependency and clones its mapper.
 */
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace LocalCopyTradingPanel.Models;

internal class LocalCopyTradingDependencyModel : BindableEntity
{
    #region Fields

    private string connectionId;
    private Connection connection;
    private Account account;
    private bool isActive;
    private LocalCopyTradingQuantityMode quantityMode;
    private double quantityMultiplier;

    #endregion Fields


    #region Properties

    [Bindable("connectionId")]
    public string ConnectionId
    {
        get => connectionId;
        set
        {
            if (!SetValue(ref connectionId, value))
            {
                return;
            }

            Connection = Core.Instance.Connections[ConnectionId];
        }
    }

    [Bindable("connection")]
    public Connection Connection
    {
        get => connection;
        set
        {
            if (!SetValue(ref connection, value))
            {
                return;
            }

            // With no account set, nothing is looked up. Otherwise the account is replaced by the
            // one Core returns for its info.
            if (Account is not null)
            {
                Account = Core.Instance.GetAccount(Account?.CreateInfo());
            }
        }
    }

    [Bindable("account")]
    public Account Account
    {
        get => account;
        set => SetValue(ref account, value);
    }

    [Bindable("isActive")]
    public bool IsActive
    {
        get => isActive;
        set => SetValue(ref isActive, value);
    }

    [Bindable("quantityMode")]
    public LocalCopyTradingQuantityMode QuantityMode
    {
        get => quantityMode;
        set => SetValue(ref quantityMode, value);
    }

    [Bindable("multiplier")]
    public double QuantityMultiplier
    {
        get => quantityMultiplier;
        set => SetValue(ref quantityMultiplier, value);
    }

    public ICopyTradingSymbolsMapper SymbolsMapper { get; }

    #endregion Properties


    #region Constructors

    public LocalCopyTradingDependencyModel(ICopyTradingSymbolsMapper parentSymbolsMapper)
    {
        SymbolsMapper = new CopyTradingSymbolsMapper(parentSymbolsMapper);
    }

    public LocalCopyTradingDependencyModel(LocalCopyTradingDependency dependency)
    {
        // ConnectionId is set first, so the resulting Connection change runs while Account is
        // still null and skips the account lookup. Account is then assigned directly from the
        // dependency.
        ConnectionId = dependency.ConnectionId;
        Account = dependency.Account;
        IsActive = dependency.IsActive;
        QuantityMode = dependency.QuantityMode;
        QuantityMultiplier = dependency.QuantityMultiplier;
        // SymbolsMapper ends up null when the dependency has no mapper or when the clone is not an
        // ICopyTradingSymbolsMapper.
        SymbolsMapper = dependency.SymbolsMapper?.Clone() as ICopyTradingSymbolsMapper;
    }

    #endregion Constructors



    #region Methods

    public override string ToString()
    {
        return $"{Connection} - {Account.GetCurrentName()}";
    }

    #endregion Methods
}
