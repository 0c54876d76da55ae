/*
 * Runs a simulated trading connection built from a user-edited list of symbol items, an initial
 * balance and an account count. The Settings property saves and restores these values. Start
 * creates a technical simulation connection, fills its Symbols, SymbolParams and SnapshotStream
 * settings from the items, and connects. Stop cancels a pending start, tears the connection down
 * and deletes its temp data. CheckErrors validates the items while idle, and feed-connection
 * callbacks move the state between WaitingForConnection and Running, starting on a background task
 * once every feed is connected; every state change raises StateChanged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using EmulatorBasedHelper.CustomRequests;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingSimulatorPanel.Business;

internal sealed class TradingSimulator : ICustomizable, IConnectionStateDependent
{
    /// <summary>
    /// Used as the name, server and identifier of the technical connection, and as both folder
    /// levels of the temp data path that Stop deletes.
    /// </summary>
    private const string STRING_IDENTIFIER = "Trading Simulator";
    private TradingSimulatorState state;
    public event Action StateChanged;
    public event Action<SymbolItem> SymbolItemsAdded;
    public event Action<SymbolItem> SymbolItemsRemoved;
    /// <summary>
    /// The setter raises StateChanged on every assignment, even when the value does not change.
    /// </summary>
    public TradingSimulatorState State
    {
        get => state;
        set
        {
            state = value;
            StateChanged?.Invoke();
        }
    }
    public string LastError { get; private set; }
    /// <summary>
    /// Returns a copy, so callers iterating it are not affected when items are added or removed;
    /// the Settings setter also searches this copy.
    /// </summary>
    public SymbolItem[] SymbolItems => symbolItems.ToArray();
    /// <summary>
    /// The getter builds a new list on each read; items whose Symbol is null are left out of the
    /// Symbols group, so they are not saved.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            List<SettingItem> result = new();
            result.Add(new SettingItemInteger("InitialBalance", initialBalance)
            {
                Text = loc._("Initial balance"),
                Minimum = 10,
                Increment = 10,
                SortIndex = 10
            });
            result.Add(new SettingItemInteger("AccountsCount", accountsCount)
            {
                Text = loc._("Accounts count"),
                Minimum = 1,
                Maximum = 100,
                Increment = 1,
                SortIndex = 11
            });

            var generalGroup = new SettingItemVisualGroup(loc._("General"), 0);
            result.ApplyVisualGroup(generalGroup, "InitialBalance");
            result.ApplyVisualGroup(generalGroup, "AccountsCount");
            result.Add(new SettingItemGroup("Symbols", new List<SettingItem>(SymbolItems
                .Where(x => x.Symbol != null)
                .Select(symbolItem =>
                {
                    var settings = symbolItem.Settings;

                    // The group is named by UniqueId, which is how the setter matches a saved
                    // group back to an existing item.
                    var symbolSettingsGroup = new SettingItemGroup(symbolItem.UniqueId, settings, 0);

                    // The null-conditional leaves the connection name blank inside the parentheses
                    // when the lookup yields null.
                    var symbolGroup = new SettingItemVisualGroup($"{symbolItem.Symbol.Name} ({Core.Instance.Connections[symbolItem.Symbol.ConnectionId]?.Name})", 0);
                    settings.ApplyVisualGroup(symbolGroup);
                    return symbolSettingsGroup;
                })
                )));

            return result;
        }
        set
        {
            // Items missing from the incoming collection leave the current balance and account
            // count unchanged.
            if (value.GetItemByName("InitialBalance") is SettingItemInteger initialBalanceItem)
            {
                initialBalance = (int)initialBalanceItem.Value;
            }

            if (value.GetItemByName("AccountsCount") is SettingItemInteger accountsCountItem)
            {
                accountsCount = (int)accountsCountItem.Value;
            }

            if (value.GetItemByName("Symbols") is SettingItemGroup symbolsGroup)
            {
                // Existing items not named in the incoming group stay in the list; only matched
                // items are updated and unmatched names become new items.
                foreach (var item in (List<SettingItem>)symbolsGroup.Value)
                {
                    if (item is SettingItemGroup symbolItemGroup)
                    {
                        if (symbolItemGroup.Value is List<SettingItem> settingItems)
                        {
                            var symbolItem = SymbolItems.FirstOrDefault(c => c?.UniqueId == symbolItemGroup.Name);
                            if (symbolItem == null)
                            {
                                symbolItems.Add(symbolItem = new SymbolItem());
                                symbolItem.SymbolChanged += Symboltem_SymbolChanged;
                            }

                            symbolItem.Settings = settingItems;
                        }
                    }
                }
                // Validation runs only when a Symbols group was present in the incoming settings.
                CheckErrors();
            }
        }
    }

    /// <summary>
    /// True while any symbol's feed is missing or not connected, whether the symbol is resolved or
    /// still a placeholder (Fake); this gates both automatic start and the fall back to waiting.
    /// </summary>
    private bool NotAllConnectionsIsConnected => symbolItems.Any(x => x.Symbol != null && (x.Symbol.Connection == null || x.Symbol.Connection.State != ConnectionState.Connected));

    private readonly ConnectionStateObserver connectionStateObserver;
    private readonly IList<SymbolItem> symbolItems;

    private Connection tradingSimulatorConnection;
    /// <summary>
    /// A new source is made on each Start and cancelled by Stop; the checks between Start's steps
    /// let a Stop issued meanwhile abandon the start before Connect.
    /// </summary>
    private CancellationTokenSource startCts;
    private int initialBalance;
    private int accountsCount;
    public TradingSimulator()
    {
        this.symbolItems = new List<SymbolItem>();
        this.initialBalance = 100_000;
        this.accountsCount = 1;
        // Starts as ReadyToRun even with no symbols; the first CheckErrors call moves it to
        // ParametersError if needed.
        this.state = TradingSimulatorState.ReadyToRun;
        this.connectionStateObserver = new ConnectionStateObserver(this, ConnectionStateObserverPriority.Medium, ConnectionState.Connected, ConnectionState.Disconnected, ConnectionState.Fail);
    }

    public void Start()
    {
        // State is set to Running before any work, so a second call returns here and CheckErrors
        // leaves the state alone during startup.
        if (state == TradingSimulatorState.Running)
        {
            return;
        }

        State = TradingSimulatorState.Running;
        startCts = new CancellationTokenSource();
        var cts = startCts.Token;
        try
        {
            var connectionInfo = Core.Instance.Connections.CreateTechnicalConnectionInfo(STRING_IDENTIFIER, STRING_IDENTIFIER, STRING_IDENTIFIER);
            tradingSimulatorConnection = Core.Instance.Connections.CreateConnection(connectionInfo);
            tradingSimulatorConnection.Type = ConnectionType.Simulation;

            var settings = tradingSimulatorConnection.Settings;
            if (cts.IsCancellationRequested)
            {
                return;
            }


            if (settings.GetItemByName("Symbols") is SettingItemObject symbolsObject)
            {
                // ToDictionary throws on a repeated UniqueId; that exception reaches the catch
                // below, which logs it and calls Stop.
                symbolsObject.Value = SymbolItems.ToDictionary(x => x.UniqueId, x => x.Symbol);
            }

            if (cts.IsCancellationRequested)
            {
                return;
            }


            if (settings.GetItemByName("SymbolParams") is SettingItemObject symbolParamsObject)
            {
                // Each item's fee settings travel with its UniqueId, so the simulator can apply
                // them to the matching simulated symbol.
                symbolParamsObject.Value = SymbolItems.Select(item => new EmulatorBasedHelper.SymbolAdditionalParametersParameters { UniqueId = item.UniqueId, Fee = new EmulatorBasedHelper.FeeCalculationSettings(item.Fee) }).ToList();
            }

            if (cts.IsCancellationRequested)
            {
                return;
            }


            var snapshot = SimulationEnvironmentControls.Models.SnapshotUtils.PrepareSnapshot(SymbolItems, initialBalance, accountsCount);
            if (settings.GetItemByName("SnapshotStream") is SettingItemObject snapshotSettingsItem)
            {
                snapshotSettingsItem.Value = snapshot;
            }

            if (cts.IsCancellationRequested)
            {
                return;
            }


            // The filled collection is assigned back before Connect so the connection starts with
            // the symbols, parameters and snapshot.
            tradingSimulatorConnection.Settings = settings;

            tradingSimulatorConnection.Connect();

            // The state is read right after Connect returns; on failure the connection stays
            // registered until Stop or a feed disconnect removes it, and LastError takes the
            // connection result's message.
            if (tradingSimulatorConnection.State != ConnectionState.Connected)
            {
                State = TradingSimulatorState.ConnectionError;

                LastError = tradingSimulatorConnection.LastConnectionResult.Message;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            Stop();
        }
    }

    /// <summary>
    /// Can be called when nothing was started: the null-conditionals skip the cancel and cache
    /// request. The cache request goes out before StopConnection, while the connection still
    /// exists.
    /// </summary>
    public void Stop()
    {
        startCts?.Cancel();
        tradingSimulatorConnection?.SendCustomRequest(new RequestParametersTradingSimulatorRemoveCache());

        StopConnection();

        // Resolves to TEMP_PATH, then the identifier folder twice.
        var dataPath = Path.Combine(Const.TEMP_PATH, STRING_IDENTIFIER, STRING_IDENTIFIER);
        if (Directory.Exists(dataPath))
        {
            try
            {
                // A failed delete is only logged; the state is still reset below.
                Directory.Delete(dataPath, true);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        State = TradingSimulatorState.ReadyToRun;
    }



    /// <summary>
    /// Disconnects only when not already disconnected, then removes the connection and clears the
    /// field, so GetSimulatedSymbolByOriginal returns null and the next Start creates a fresh
    /// connection.
    /// </summary>
    private void StopConnection()
    {
        if (tradingSimulatorConnection != null)
        {
            if (tradingSimulatorConnection.State != ConnectionState.Disconnected)
            {
                tradingSimulatorConnection.Disconnect();
            }

            Core.Instance.Connections.RemoveConnection(tradingSimulatorConnection);
            tradingSimulatorConnection = null;
        }
    }

    internal void ApplySavedState(TradingSimulatorState savedState)
    {
        // Only a saved WaitingForConnection or Running state is acted on; any other saved state
        // leaves the current state as it is.
        if (savedState == TradingSimulatorState.WaitingForConnection || savedState == TradingSimulatorState.Running)
        {
            if (NotAllConnectionsIsConnected)
            {
                State = TradingSimulatorState.WaitingForConnection;
            }
            else
            {
                // Start runs on a background task, so this call returns before the connection is
                // made.
                Task.Factory.StartNew(Start);
            }
        }
    }

    public void AddSymbol()
    {
        // The new item has no symbol yet, so the CheckErrors call below reports a missing symbol
        // until one is chosen.
        var symbolItem = new SymbolItem();
        symbolItem.SymbolChanged += Symboltem_SymbolChanged;

        symbolItems.Add(symbolItem);

        SymbolItemsAdded?.Invoke(symbolItem);

        CheckErrors();
    }

    public void RemoveSymbol(SymbolItem symboltem)
    {
        symbolItems.Remove(symboltem);
        // Unsubscribing keeps a removed item from triggering validation later.
        symboltem.SymbolChanged -= Symboltem_SymbolChanged;

        SymbolItemsRemoved?.Invoke(symboltem);

        CheckErrors();
    }

    private void Symboltem_SymbolChanged()
    {
        CheckErrors();
    }

    public Symbol GetSimulatedSymbolByOriginal(SymbolItem symbolItem)
    {
        if (tradingSimulatorConnection == null)
        {
            return null;
        }

        if (tradingSimulatorConnection.State != ConnectionState.Connected)
        {
            return null;
        }

        // Simulated symbols are looked up by Id equal to the item's UniqueId, the same key Start
        // used for the Symbols dictionary.
        return tradingSimulatorConnection.BusinessObjects.Symbols.FirstOrDefault(x => x.Id == symbolItem.UniqueId);
    }

    void IConnectionStateDependent.OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
    {
        if (e.NewState == ConnectionState.Connected)
        {
            // Symbols on the connection that just connected are re-resolved through their create
            // info, so placeholders can become the feed's real symbols.
            foreach (var symbol in SymbolItems.Where(x => x.Symbol != null).Where(x => x.Symbol.ConnectionId == connection.Id))
            {
                symbol.Symbol = Core.Instance.GetSymbol(symbol.Symbol.CreateInfo());
            }
        }

        switch (State)
        {
            case TradingSimulatorState.WaitingForConnection:
                if (!NotAllConnectionsIsConnected)
                {
                    Task.Factory.StartNew(Start);
                }

                break;
            // Example: Running, then a feed disconnects; the state becomes WaitingForConnection
            // and the block below removes the simulator connection. When the feed reconnects, the
            // WaitingForConnection case calls Start again, which builds a new connection.
            case TradingSimulatorState.Running:
                if (NotAllConnectionsIsConnected)
                {
                    State = TradingSimulatorState.WaitingForConnection;
                }

                break;

            // Covers ReadyToRun, ParametersError and ConnectionError; revalidating can move
            // ConnectionError back to ReadyToRun or to ParametersError.
            default:
                CheckErrors();
                break;
        }


        // Runs in every state, including WaitingForConnection, whenever an observed connection
        // reports Disconnected or Fail.
        if (
            e.NewState == ConnectionState.Disconnected ||
            e.NewState == ConnectionState.Fail
            )
        {
            StopConnection();
        }
    }

    private void CheckErrors()
    {
        // The two active states return early so validation never overrides them.
        if (State == TradingSimulatorState.WaitingForConnection)
        {
            return;
        }

        if (State == TradingSimulatorState.Running)
        {
            return;
        }

        // Checks run in order and stop at the first failure: no items, then a missing symbol, then
        // an unresolved Fake symbol.
        if (!symbolItems.Any())
        {
            LastError = "No added symbols";
            State = TradingSimulatorState.ParametersError;
            return;
        }

        if (symbolItems.Any(x => x.Symbol == null))
        {
            LastError = "One or more symbols are missing";
            State = TradingSimulatorState.ParametersError;
            return;
        }

        if (symbolItems.Any(x => x.Symbol.State == BusinessObjectState.Fake))
        {
            // If a Fake symbol's feed is connected, the symbol is missing from that feed;
            // otherwise its feed is down. Example: one Fake symbol on a connected feed gives "do
            // not exist".
            if (symbolItems.Where(x => x.Symbol.State == BusinessObjectState.Fake).Any(x => x.Symbol.Connection != null && x.Symbol.Connection.State == ConnectionState.Connected))
            {
                LastError = "One or more symbols do not exist";
            }
            else
            {
                LastError = "Disconnected feed for one or more symbols";
            }

            State = TradingSimulatorState.ParametersError;
            return;
        }

        State = TradingSimulatorState.ReadyToRun;
    }

    public ConnectionDependency GetConnectionStateDependency()
    {
        // Lists the feed connection ids of every item with a symbol.
        return new ConnectionDependency()
        {
            Behavior = ConnectionDependencyBehavior.ActiveConnectionsOnlyForStart,
            DependentConnectionsIds = SymbolItems
                .Where(x => x.Symbol != null)
                .Select(x => x.Symbol.ConnectionId)
                .ToArray()
        };
    }
}
