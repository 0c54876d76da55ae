using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer;

/// <summary>The objects one connection holds: assets, symbols, accounts, orders, positions and trades.</summary>
public partial class BusinessObjects
{
    private readonly Connection connection;
    private readonly ConcurrentDictionary<string, Asset> assets = new();
    private readonly ConcurrentDictionary<string, Symbol> symbols = new();
    private readonly ConcurrentDictionary<string, Account> accounts = new();
    internal readonly ConcurrentDictionary<string, Order> orders = new();
    internal readonly ConcurrentDictionary<string, Position> positions = new();
    internal readonly ConcurrentDictionary<string, Trade> trades = new();

    internal BusinessObjects(Connection connection)
    {
        this.connection = connection;
    }

    public Asset[] Assets => this.assets.Values.ToArray();
    public Symbol[] Symbols => this.symbols.Values.ToArray();
    public Account[] Accounts => this.accounts.Values.ToArray();
    public Order[] Orders => this.orders.Values.ToArray();
    public Position[] Positions => this.positions.Values.ToArray();
    public Trade[] Trades => this.trades.Values.ToArray();

    public Symbol GetSymbol(string id) => id != null && this.symbols.TryGetValue(id, out var symbol) ? symbol : null;

    public Account GetAccount(string id) => id != null && this.accounts.TryGetValue(id, out var account) ? account : null;

    internal Asset GetOrCreateAsset(string id) => this.assets.GetOrAdd(id, key => new Asset(key, key, this.connection?.Id));

    internal Symbol AddOrUpdate(Integration.MessageSymbol message)
    {
        if (this.symbols.TryGetValue(message.Id, out var symbol))
        {
            symbol.Update(message);
            symbol.OnUpdated();
            return symbol;
        }
        return this.symbols.GetOrAdd(message.Id, _ => new Symbol(message, this.connection));
    }

    internal Account AddOrUpdate(Integration.MessageAccount message)
    {
        if (this.accounts.TryGetValue(message.AccountId, out var account))
        {
            account.Update(message);
            account.OnUpdated();
            return account;
        }
        account = message is Integration.MessageCryptoAccount crypto ? new CryptoAccount(crypto, this.connection) : new Account(message, this.connection);
        if (!this.accounts.TryAdd(message.AccountId, account))
            return this.accounts[message.AccountId];
        Core.Instance.OnAccountAdded(account);
        return account;
    }

    internal void Clear()
    {
        this.symbols.Clear();
        this.accounts.Clear();
        this.orders.Clear();
        this.positions.Clear();
        this.trades.Clear();
    }
}
