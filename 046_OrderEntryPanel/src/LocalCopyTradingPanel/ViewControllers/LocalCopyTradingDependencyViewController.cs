/*
 * Drives one dependency row by exposing its active flag, connection, account, quantity mode,
 * multiplier and delete command as Bindable properties. It also owns a
 * LocalCopyTradingDependencyView whose controls bind to those properties. Picking a connection
 * reloads that connection's accounts sorted by name, and replacing the account list selects its
 * first entry, so a selection flows from connection to accounts to account. OnInitialize creates
 * the view, OnPopulate fills the connection list, and BindContext binds the values by name,
 * storing the connection as its id. Dispose tears down the view and clears the row's HTML.
 */
using System.Linq;
using System.Windows.Input;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.Convertors;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LocalCopyTradingPanel.ViewControllers;

public class LocalCopyTradingDependencyViewController(IHtmlBindable bindedObject) 
    : TemplateViewController(bindedObject, "dependency", "dependencies")
{
    //
    // Fields
    //
    private bool isActive;
    private ConnectionInfo[] connections;
    private ConnectionInfo selectedConnection;
    private global::TradingPlatform.BusinessLayer.Account[] accounts;
    private global::TradingPlatform.BusinessLayer.Account selectedAccount;
    private LocalCopyTradingQuantityMode selectedQuantityMode;
    private double selectedMultiplier;
    private ICommand deleteCommand;
    private LocalCopyTradingDependencyView view;

    //
    // Properties
    //
    [Bindable("isActive")]
    private bool IsActive
    {
        get => isActive;
        set => SetValue(ref isActive, value);
    }

    [Bindable("connections")]
    private ConnectionInfo[] Connections
    {
        get => connections;
        set => SetValue(ref connections, value);
    }

    [Bindable("connection")]
    private ConnectionInfo SelectedConnection
    {
        get => selectedConnection;
        set
        {
            // Only a real change reloads the accounts, so setting the same connection again keeps
            // the current account list and selection.
            if (!SetValue(ref selectedConnection, value))
                return;
            // If the lookup by id gives null or has no business objects, the ?. chain yields a
            // null list, and the Accounts setter then sets SelectedAccount to null.
            Accounts = Core.Instance.Connections[SelectedConnection?.ConnectionId]?.BusinessObjects?.Accounts
                ?.OrderBy(a => a.Name)
                .ToArray();
        }
    }

    [Bindable("accounts")]
    private global::TradingPlatform.BusinessLayer.Account[] Accounts
    {
        get => accounts;
        set
        {
            if (!SetValue(ref accounts, value))
                return;
            // Replaces any earlier account choice with the first account. Accounts named "B" and
            // "A" are sorted to [A, B], so A is picked, and an empty or null list selects null.
            SelectedAccount = Accounts?.FirstOrDefault();
        }
    }

    [Bindable("account")]
    private global::TradingPlatform.BusinessLayer.Account SelectedAccount
    {
        get => selectedAccount;
        set => SetValue(ref selectedAccount, value);
    }

    [Bindable("quantityMode")]
    private LocalCopyTradingQuantityMode SelectedQuantityMode
    {
        get => selectedQuantityMode;
        set => SetValue(ref selectedQuantityMode, value);
    }

    [Bindable("multiplier")]
    private double SelectedMultiplier
    {
        get => selectedMultiplier;
        set => SetValue(ref selectedMultiplier, value);
    }

    [Bindable("deleteCommand")]
    private ICommand DeleteCommand
    {
        get => deleteCommand;
        set => SetValue(ref deleteCommand, value);
    }

    //
    // Methods
    //
    protected override void OnInitialize()
    {
        base.OnInitialize();
        // This controller becomes the view's binding context, so names the view binds, such as
        // "connections" and "deleteCommand", resolve to the properties here.
        view = new LocalCopyTradingDependencyView(BindedObject, ElementId) {BindingContext = this};
    }

    protected override void BindContext()
    {
        base.BindContext();
        Bind("isActive").ApplyValue();
        // The connection is bound as its id through ConnectionInfoToIdConverter and not as the
        // ConnectionInfo object.
        Bind("connection", "connectionId").WithConvertor(new ConnectionInfoToIdConverter()).ApplyValue();
        Bind("account").ApplyValue();
        Bind("quantityMode").ApplyValue();
        Bind("multiplier").ApplyValue();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        // Offers only connected connections whose Info is not null, taken as a snapshot each time
        // populate runs.
        Connections = Core.Instance.Connections.Connected
            .Select(c => c.Info)
            .Where(i => i != null)
            .ToArray();
    }
    
    public override void Dispose()
    {
        base.Dispose();
        view?.Dispose();
        // After the base and the view are disposed, the row's HTML element is cleared with an
        // empty string.
        BindedObject.UpdateHtml(ElementId, HtmlAction.Clear, string.Empty);
    }
}
