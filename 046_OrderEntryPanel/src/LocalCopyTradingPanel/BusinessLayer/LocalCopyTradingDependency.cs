/*
 * Represents one dependency account of a copy-trading bot: its quantity mode and multiplier, the
 * order links between the main account and this account, and a symbol mapper built on the parent
 * bot's mapper. Symbols are resolved in three steps: the mapper first, then the same symbol id on
 * this account's connection, then a name search on that connection. The base class uses
 * IsOrderLinked when it rebuilds its cache of existing orders, so linked orders in either
 * direction stay out of that cache. Settings appends the quantity values, order links and symbol
 * map to the base settings, and the setter restores them under the same keys.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using JetBrains.Annotations;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace LocalCopyTradingPanel.BusinessLayer;

/// <summary>
/// Binds information about dependency account.
/// </summary>
[UsedImplicitly]
internal class LocalCopyTradingDependency : LocalCopyTradingEntity, ICopyTradingDependencyContext
{
    private LocalCopyTradingQuantityMode quantityMode;
    private double quantityMultiplier;

    /// <summary>
    /// Mode which used in order attributes copying process.
    /// </summary>
    [Bindable("quantityMode")]
    public LocalCopyTradingQuantityMode QuantityMode
    {
        get => quantityMode;
        set => SetValue(ref quantityMode, value);
    }

    /// <summary>
    /// Order quantity multiplier.
    /// </summary>
    [Bindable("multiplier")]
    public double QuantityMultiplier
    {
        get => quantityMultiplier;
        set => SetValue(ref quantityMultiplier, value);
    }

    /// <summary>
    /// Related bot.
    /// </summary>
    public ICopyTradingBotContext ParentContext { get; }

    /// <summary>
    /// Linked orders between main account and this dependency. 
    /// </summary>
    public LinksCollection LinkedOrders { get; }

    /// <summary>
    /// Creates new instance.
    /// </summary>
    /// <param name="parentContext">Related bot.</param>
    public LocalCopyTradingDependency(ICopyTradingBotContext parentContext)
    {
        ParentContext = parentContext;

        // These defaults also serve as fallbacks in the Settings setter, which passes the current
        // values to GetValueOrDefault when a key is missing.
        QuantityMode = LocalCopyTradingQuantityMode.Percentage;
        QuantityMultiplier = 1;

        LinkedOrders = new LinksCollection();
        // The base class calls SymbolsMapper.UpdateMaps on every connection state change, so the
        // mapper has to be assigned here.
        SymbolsMapper = new CopyTradingSymbolsMapper(parentContext.SymbolsMapper);
    }

    /// <inheritdoc/>
    public override void Dispose()
    {
        base.Dispose();
        // base.Dispose unsubscribes from Core.Instance.OrderRemoved and disposes the connection
        // observer, and then the order links are released.
        LinkedOrders.Dispose();
    }

    /// <inheritdoc/>
    public override bool IsOrderLinked(string orderId)
    {
        // Null or empty ids are never treated as linked.
        if (string.IsNullOrEmpty(orderId))
        {
            return false;
        }

        // An id counts as linked whether it appears on the main-account side or on the dependency
        // side of a link.
        return LinkedOrders.ContainsDirect(orderId) || LinkedOrders.ContainsReverse(orderId);
    }

    /// <summary>
    /// Clears linked orders.
    /// </summary>
    public void ClearRelations()
    {
        // Only the links are cleared; ExistingOrdersCache and OrderStates are left as they are.
        LinkedOrders.Clear();
    }

    /// <summary>
    /// Returns mapped symbol which belongs to dependency.
    /// </summary>
    /// <param name="parentSymbolId">Parent symbol.</param>
    /// <param name="symbol">Mapped symbol.</param>
    /// <returns>True if search was successful otherwise false.</returns>
    public bool TryGetMappedSymbol(
        SymbolComplexIdentifier parentSymbolId,
        out Symbol symbol)
    {
        symbol = null;

        // Returns true only when the mapper reports success and also yields a non-null symbol.
        return SymbolsMapper.TryGetMappedSymbol(parentSymbolId, out symbol) && symbol is not null;
    }

    /// <summary>
    /// Tries to search symbol related with dependency.
    /// </summary>
    /// <param name="symbol">Symbol which should be found.</param>
    /// <param name="result">Symbol which was found.</param>
    /// <param name="callerName">Name which calls method.</param>
    /// <returns>True if search was successful otherwise false.</returns>
    public bool TryFindSimilarSymbol(
        Symbol symbol,
        out Symbol result,
        [CallerMemberName] string callerName = null)
    {
        result = null;

        // An explicit mapping takes priority over any lookup by id or by name.
        if (TryGetMappedSymbol(symbol.ComplexId, out result))
        {
            return result is not null;
        }

        DebugLog($"Try get symbol by id {symbol.Id}", nameof(TryFindSimilarSymbol));
        // Looks up the source symbol's id on this dependency's connection without downloading
        // non-fixed lists.
        result = Core.Instance.GetSymbol(
            new GetSymbolRequestParameters
            {
                SymbolId = symbol.Id
            },
            ConnectionId,
            NonFixedListDownload.DoNotDownload);
        if (result is not null)
        {
            return true;
        }

        DebugLog($"Search symbol {symbol.Name}", callerName);
        // The search is limited to the source symbol's exchange and symbol type and filtered by
        // its name; a null exchange puts a null id into the exchange list.
        var symbols = Core.Instance.SearchSymbols(
            new SearchSymbolsRequestParameters
            {
                ConnectionId = ConnectionId,
                ExchangeIds = new List<string> { symbol.Exchange?.Id },
                SymbolTypes = new List<SymbolType> { symbol.SymbolType },
                FilterName = symbol.Name
            });
        // Only an exact name match is accepted, and the first one wins.
        var symbolSimilarName = symbols?.FirstOrDefault(s => s.Name == symbol.Name);
        if (symbolSimilarName is null)
        {
            // Instead of returning false, an exception is thrown that lists the ids the search
            // returned, so callers must be ready to handle it.
            throw new Exception($"Can't find symbol {symbol.Name}. Search result = " + string.Join(
                ", ",
                symbols?.Select(s => s.Id) ?? Array.Empty<string>()));
        }

        // The search result is used only for its id; the full symbol is fetched again on this
        // connection.
        result = Core.Instance.GetSymbol(
            new GetSymbolRequestParameters
            {
                SymbolId = symbolSimilarName.Id
            },
            ConnectionId,
            NonFixedListDownload.DoNotDownload);

        return result is not null;
    }

    /// <summary>
    /// Checks group operation is skip or not.
    /// </summary>
    /// <param name="groupTradingOperation">Group operation.</param>
    /// <returns>True if group trading operation should be skip otherwise false.</returns>
    public bool IsSkipGroupOperationRequired(GroupTradingOperation groupTradingOperation)
    {
        bool isSkipGroupOperationRequired;
        // On the main account's own connection the operation is skipped unless
        // SkipExternalRequests or SkipByCopyTrading is set; a filter of None counts as skip.
        if (ParentContext.ConnectionId == ConnectionId)
        {
            isSkipGroupOperationRequired = groupTradingOperation.Filters == GroupTradingOperationFilters.None
                                           || groupTradingOperation.Filters != GroupTradingOperationFilters.None
                                           && !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipExternalRequests)
                                           && !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipByCopyTrading);
        }
        else
        {
            // On a different connection the operation is skipped only when none of SkipAll,
            // SkipByClient, SkipExternalRequests and SkipByCopyTrading is set. For example,
            // SkipByClient alone gives true on the same connection but false here.
            isSkipGroupOperationRequired = !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipAll)
                                           && !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipByClient)
                                           && !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipExternalRequests)
                                           && !groupTradingOperation.Filters.HasFlag(
                                               GroupTradingOperationFilters.SkipByCopyTrading);
        }

        if (isSkipGroupOperationRequired)
        {
            DebugLog($"Skip operation required. Group operation = {groupTradingOperation}", nameof(IsSkipGroupOperationRequired));
        }

        return isSkipGroupOperationRequired;
    }

    private void DebugLog(
        string message,
        [CallerMemberName] string callerName = null)
    {
        // Nothing is logged when the parent bot has no logger.
        ParentContext.Logger?.DebugLog(GetDebugName(), message, callerName);
    }

    private string GetDebugName()
    {
        // Produces "connection(account)", and a null connection or account leaves that part empty.
        return Connection?.Name + "(" + Account?.Name + ")";
    }

    /// <summary>
    /// Custom description for debug prints.
    /// </summary>
    /// <param name="request">Formatted request.</param>
    public static string FormatRequest(RequestParameters request)
    {
        // Request types without a specific label fall back to "<Type> copied".
        return request.Type switch
        {
            RequestType.PlaceOrder => "Order copied",
            RequestType.UpdateOrder => "Order modified",
            RequestType.CancelOrder => "Order cancelled",
            RequestType.ClosePosition => "Position closed",
            _ => $"{request.Type} copied"
        };
    }

    /// <inheritdoc/>
    public override IList<SettingItem> Settings
    {
        get
        {
            // The base getter builds a new list on every call, so adding items to it does not
            // change any stored state.
            var baseSettings = base.Settings;

            // The enum is stored as an int, and the setter casts it back.
            baseSettings.Add(
                new SettingItemInteger("quantityMode", (int) QuantityMode)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
            baseSettings.Add(
                new SettingItemDouble("quantityMultiplier", QuantityMultiplier)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
            // Each link becomes a hidden string item whose name is the key and whose value is the
            // linked id, and the setter reads them back in that same form.
            baseSettings.Add(
                new SettingItemGroup(
                    "ordersMap",
                    LinkedOrders.All.Select(i => (SettingItem) new SettingItemString(i.Key, i.Value)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    }).ToList()));
            baseSettings.Add(
                new SettingItemGroup(
                    "symbolsMap",
                    SymbolsMapper.Settings));

            return baseSettings;
        }
        set
        {
            // Connection, account and active state are applied first, and then the values that
            // belong to the dependency.
            base.Settings = value;
            QuantityMode = (LocalCopyTradingQuantityMode) value.GetValueOrDefault((int) QuantityMode, "quantityMode");
            QuantityMultiplier = value.GetValueOrDefault(QuantityMultiplier, "quantityMultiplier");

            if (value.TryGetValue("ordersMap", out IList<SettingItem> ordersMap))
            {
                foreach (var ordersGroupItem in ordersMap)
                {
                    // Links are added to the existing collection, which is not cleared beforehand.
                    LinkedOrders.Link(ordersGroupItem.Name, ordersGroupItem.Value.ToString());
                }
            }

            if (value.TryGetValue("symbolsMap", out IList<SettingItem> symbolsMap))
            {
                // The symbol map is restored only when the group is present, so a missing group
                // keeps the current mappings.
                SymbolsMapper.Settings = symbolsMap;
            }
        }
    }
}
