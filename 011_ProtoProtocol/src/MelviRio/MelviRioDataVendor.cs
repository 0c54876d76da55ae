/*
 * Exposes a data vendor that hands all market data work to an inner DxFeed vendor created at
 * connect time. Connect turns the stored auth result and environment into a new settings list for
 * that inner vendor. It also routes the inner vendor's messages through this vendor. Disconnect
 * stops the inner vendor and detaches the handler. Every other override forwards its call. Because
 * the inner vendor is null until Connect, the nullable overrides return null and AllowNonFixedList
 * returns false before then.
 */
using DxFeedVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using static MelviRio.SettingsNames;
using DxFeed = DxFeedVendor.DxFeedVendor;
using static TradingPlatform.BusinessLayer.Utils.EnumLocalizator;

namespace MelviRio;

internal class MelviRioDataVendor : Vendor, IMelviRio
{
    private DxFeed? dxVendor;
    /// <summary>
    /// Supplied at construction; its Token and Details fill the inner vendor's connection settings.
    /// </summary>
    private readonly AuthInfo authInfo;
    private readonly Environments environment;

    public MelviRioDataVendor(AuthInfo authInfo, Environments environment)
    {
        this.authInfo = authInfo;
        this.environment = environment;
    }

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var connectionSettings = connectRequestParameters.ConnectionSettings;

        var token = authInfo.Token;
        // Each detail string may hold several exchange names separated by semicolons, so ["A;B",
        // "C"] yields A, B, C as the selectable exchanges.
        var exchanges = authInfo.Details.SelectMany(t => t.Split(';'));

        // The inner vendor receives this list instead of the caller's settings; only the
        // live-quotes item is carried over from those.
        var tmpSettings = new List<SettingItem>
        {
            new SettingItemGroup(ConnectionSettings,
                new List<SettingItem>
                {
                    new SettingItemSelectorLocalized(CONNECTION, new SelectItem(CONNECTION_REAL, CONNECTION_REAL), new List<SelectItem>()),
                    new SettingItemString(Token, token),
                    new SettingItemSelector(AvailableExchanges, string.Empty, exchanges),
                    new SettingItemString(EnvironmentNodeName, environment == Environments.demo ? CONNECTION_DEMO : CONNECTION_REAL)
                })
        };

        // Copied across only when present, so the inner vendor receives the caller's live-quotes
        // choice unchanged.
        if (connectionSettings.TryGetItemByName(UseLiveQuotesNodeName, out var liveQuotesNode))
            tmpSettings.Add(liveQuotesNode!);

        // A new inner vendor is built on each Connect, with the license check on connect skipped
        // and stock lot sizes not applied. Its NewMessage event is wired to Vendor_NewMessage.
        dxVendor = new DxFeed {SkipLicenseCheckOnConnect = true, ApplyStocksLotSize = false}.Also(s => s.NewMessage += Vendor_NewMessage);

        return dxVendor.Connect(new ConnectRequestParameters(tmpSettings));
    }

    public override void OnConnected(CancellationToken token)
    {
        dxVendor?.OnConnected(token);
    }

    public override void Disconnect()
    {
        if (dxVendor != null)
        {
            dxVendor.Disconnect();
            // Detaching the handler stops this vendor from relaying further messages from the
            // disconnected inner vendor.
            dxVendor.NewMessage -= Vendor_NewMessage;
        }
        // Runs whether or not an inner vendor was ever created.
        base.Disconnect();
    }

    public override PingResult? Ping()
    {
        return dxVendor?.Ping();
    }

    private void Vendor_NewMessage(object? sender, VendorEventArgs e)
    {
        // Re-publishes inner vendor messages as this vendor's own.
        base.PushMessage(e.Message);
    }

    public override IList<MessageSymbol>? GetSymbols(CancellationToken token)
    {
        return dxVendor?.GetSymbols(token);
    }

    public override IList<MessageExchange>? GetExchanges(CancellationToken token)
    {
        return dxVendor?.GetExchanges(token);
    }

    public override IList<MessageAsset>? GetAssets(CancellationToken token)
    {
        return dxVendor?.GetAssets(token);
    }

    public override MessageSymbolTypes? GetSymbolTypes(CancellationToken token)
    {
        return dxVendor?.GetSymbolTypes(token);
    }

    public override IList<MessageSymbolInfo>? GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
    {
        return dxVendor?.GetFutureContracts(requestParameters);
    }

    public override MessageSymbol? GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        return dxVendor?.GetNonFixedSymbol(requestParameters);
    }

    public override IList<MessageSymbolInfo>? SearchSymbols(SearchSymbolsRequestParameters requestParameters)
    {
        return dxVendor?.SearchSymbols(requestParameters);
    }

    public override IList<MessageSymbolInfo>? GetStrikes(GetStrikesRequestParameters requestParameters)
    {
        return dxVendor?.GetStrikes(requestParameters);
    }

    public override IList<MessageOptionSerie>? GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
    {
        return dxVendor?.GetOptionSeries(requestParameters);
    }

    public override bool AllowNonFixedList => dxVendor?.AllowNonFixedList ?? false;
    public MessageSymbolInfo? GetActiveFuturesContract(string symbol, CancellationToken token) => dxVendor.GetActiveFuturesContract(symbol, token);

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        dxVendor?.SubscribeSymbol(parameters);
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        dxVendor?.UnSubscribeSymbol(parameters);
    }

    public override HistoryMetadata? GetHistoryMetadata(CancellationToken cancelationToken)
    {
        return dxVendor?.GetHistoryMetadata(cancelationToken);
    }

    public override IList<IHistoryItem>? LoadHistory(HistoryRequestParameters requestParameters)
    {
        return dxVendor?.LoadHistory(requestParameters);
    }

    public override VolumeAnalysisMetadata? GetVolumeAnalysisMetadata()
    {
        return dxVendor?.GetVolumeAnalysisMetadata();
    }

    public override VendorVolumeAnalysisByPeriodResponse? LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
    {
        return dxVendor?.LoadVolumeAnalysis(requestParameters);
    }
}
