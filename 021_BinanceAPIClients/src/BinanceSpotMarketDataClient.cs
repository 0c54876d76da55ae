using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using Refit;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients;

/// <summary>
/// Класс, реализующий логику вызова API-методов раздела спотового рынка Market Data
/// </summary>
/// <remarks>
/// Создает экземпляр класса <see cref="BinanceSpotMarketDataClient"/>
/// </remarks>
/// <param name="config">Конфигурация подключения клиента к API Binance</param>
/// <param name="apiLimiter">Реализация управления лимитами для API-запросов Binance</param>
/// <param name="logger">Логгер</param>
public class BinanceSpotMarketDataClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
    : BinanceClient(config, apiLimiter, logger), IBinanceMarketDataClient, IBinanceTestConnectivityClient
{
    /// <summary>
    /// Предоставляет доступ к спотовому API-интерфейсу маркетдаты Binance
    /// </summary>
    private IBinanceSpotMarketDataApi MarketDataApi => field ??= this.CreateMarketDataApi<IBinanceSpotMarketDataApi>(Config);

    #region Market Data

    /// <summary>
    /// Проверить уровень доступа к API-интерфейсу
    /// </summary>
    /// <param name="priority">Приоритет вызова</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<object>> TestConnectivityAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The explicit object type argument is needed because this endpoint has no typed payload
        // to infer from. The trailing ! only silences nullable analysis and adds no runtime check.
        return Limiter.ApiCall<object>(() => MarketDataApi.TestConnectivityAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation)!;
    }

    #region Market Data endpoints

    /// <summary>
    /// Получает текущую информацию о торговых парах и функциональных переключателях (фильтрах).
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceExchangeInfo>> GetExchangeInfoAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // Every market data call is counted against the Spot limit bucket. The same token goes to
        // the limiter and to the request, so cancelling stops both a queued wait and an in-flight
        // call.
        return Limiter.ApiCall(() => MarketDataApi.GetExchangeInfoAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить книгу ордеров
    /// </summary>
    /// <param name="symbol">Символ</param>
    /// <param name="limit">Лимит количества записей</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrderBook>> GetOrderBookAsync
        (
            string symbol,
            int limit,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The limit is passed through as given, with no range check here. Values the server
        // rejects come back as a failed response rather than an exception raised by this method.
        return Limiter.ApiCall(() => MarketDataApi.GetOrderBookAsync(symbol, limit, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить свечные данные
    /// </summary>
    /// <param name="symbol">Символ</param>
    /// <param name="interval">Интервал</param>
    /// <param name="start">Время старта</param>
    /// <param name="end">Время окончания</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceBar[]>> GetCandlestickDataAsync
        (
            string symbol,
            string interval,
            long start,
            long end,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The start and end values are passed through unchanged. The method does not check that
        // start is before end, and it does not convert the time units.
        return Limiter.ApiCall(() => MarketDataApi.GetCandlestickDataAsync(symbol, interval, start, end, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить тикерные цены для всех символов
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // This call takes no symbol filter, so it asks for prices of every symbol in one request.
        return Limiter.ApiCall(() => MarketDataApi.GetPriceTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить статистику изменения цен на 24 часа
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceTicker[]>> GetTickersAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // This call has no symbol filter, so the whole 24-hour statistics list comes back in one
        // response.
        return Limiter.ApiCall(() => MarketDataApi.GetTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить лучшую цену/qty на книге ордеров для символа или символов
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // There is no symbol parameter, so the best bid and ask are requested for all symbols at
        // once.
        return Limiter.ApiCall(() => MarketDataApi.GetBookTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить список последних сделок
    /// </summary>
    /// <param name="symbol">Код торговой пары</param>
    /// <param name="limit">Количество последних сделок</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceTrade[]>> GetRecentTradesAsync
        (
            string symbol,
            int? limit,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The query object is built inside the delegate, so the limiter gets a fresh instance each
        // time it invokes the call. A null limit is left unset in the query object.
        return Limiter.ApiCall(
            () => MarketDataApi.GetRecentTradesAsync(new BinanceTradesQueryParams {Symbol = symbol, Limit = limit},
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить написок старых сделок по номеру сделки
    /// </summary>
    /// <param name="symbol">Код торговой пары</param>
    /// <param name="limit">Количество последних сделок</param>
    /// <param name="fromId">Номер сделки, начиная с которого нужно выводить сделки</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceTrade[]>> GetTradesHistoryAsync
        (
            string symbol,
            int? limit,
            long? fromId,
            BinanceRequestPriority priority,
            CancellationToken cancellation)
    {
        // Unlike the other market data calls here, this one passes the API key from the
        // configuration explicitly. A null fromId or limit is left unset in the query object.
        return Limiter.ApiCall(
            () => MarketDataApi.GetTradesHistoryAsync(new BinanceTradesQueryParams
                {
                    Symbol = symbol,
                    Limit = limit,
                    FromId = fromId
                }, Config.ApiKey,
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить список агрегированных старых сделок
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync
        (
            BinanceAggregatedTradesQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The caller's query object is forwarded as is, and the configured API key is sent
        // alongside it. Symbol and range checks are left to the server.
        return Limiter.ApiCall(() => MarketDataApi.GetAggregatedTradesHistoryAsync(queryParams, Config.ApiKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }
    #endregion
    #endregion
}
