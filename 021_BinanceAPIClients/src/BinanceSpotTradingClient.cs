using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients;

/// <summary>
/// Класс, реализующий логику вызова API-методов раздела спотового рынка Trading
/// </summary>
/// <remarks>
/// Создает экземпляр класса <see cref="BinanceSpotTradingClient"/>
/// </remarks>
/// <param name="config">Конфигурация подключения клиента к API Binance</param>
/// <param name="apiLimiter">Реализация управления лимитами для API-запросов Binance</param>
/// <param name="logger">Логгер</param>
public class BinanceSpotTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
    : BinanceClient(config, apiLimiter, logger),
        IBinanceTradingClient, IBinanceOcoClient, IBinanceWalletHistoryClient, IBinanceTransferClient
{
    /// <summary>
	/// Предоставляет доступ к спотовому API-интерфейсу Trading Binance
	/// </summary>
    private IBinanceSpotTradingApi TradingApi => field ??= this.CreateTradingApi<IBinanceSpotTradingApi>(Config, Logger);

    #region UserData Streams

    #region UserData Streams endpoints

    /// <summary>
    /// Создать listenKey
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // Listen-key calls share the Spot bucket with trading calls, so heavy order traffic can
        // delay key creation.
        return Limiter.ApiCall(() => TradingApi.CreateListenKeyAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// "Пингует" listenKey для продления его доступности
    /// </summary>
    /// <param name="listenKey">Ключ прослушивателя</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<object>> PingListenKeyAsync
        (
            string listenKey,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The explicit object type argument is needed because this endpoint has no typed payload
        // to infer from. The trailing ! only silences nullable analysis.
        return Limiter.ApiCall<object>(() => TradingApi.PingListenKeyAsync(listenKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation)!;
    }

    /// <summary>
    /// Закрыть listenKey
    /// </summary>
    /// <param name="listenKey">Ключ прослушивателя</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<object>> CloseListenKeyAsync
        (
            string listenKey,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The key is passed through without validation, so an empty or stale key reaches the
        // server as is.
        return Limiter.ApiCall<object>(() => TradingApi.CloseListenKeyAsync(listenKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation)!;
    }
    #endregion
    #endregion

    #region Trading

    #region Trading endpoints

    /// <summary>
    /// Получить информацию об аккаунте
    /// </summary>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync
        (
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // A new, empty query object is created on every call and carries no parameters set by the
        // caller.
        return Limiter.ApiCall(
            () => TradingApi.GetAccountInformationAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Информация о возвратах комиссий пользователя
    /// </summary>
    /// <param name="brokerId">ID брокера</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync
        (
            string brokerId,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // This call is counted against the MarginIP bucket rather than Spot. The brokerId argument
        // goes into ApiAgentCode, while the BrokerId and Type fields are set to null on purpose.
        return Limiter.ApiCall(() => TradingApi.GetUserRebatesInfoAsync(
            new BinanceUserRebatesInfoQueryParams
            {
                ApiAgentCode = brokerId,
                BrokerId = null,
                Type = null
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
    }

    /// <summary>
    /// Получить список текущих открытых ордеров
    /// </summary>
    /// <param name="symbol">Код торговой пары</param>
    /// <param name="isIsolated">
    ///  для кросс-маржинального счета передайте "FALSE", для изолированного маржинального
    ///  счета передайте "TRUE"
    ///</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync
        (
            string symbol,
            bool? isIsolated,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // A null isIsolated is left unset in the query object. True or false is passed through to
        // choose between the isolated and cross margin account.
        return Limiter.ApiCall(
            () => TradingApi.GetCurrentOpenOrdersAsync(new BinanceOpenOrdersQueryParams
                {
                    Symbol = symbol,
                    IsIsolated = isIsolated
                },
                cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить информацию о всех ордерах по аккаунту
    /// </summary>
    /// <param name="queryParams">
    ///  Параметры запроса. Символ торговой пары обязателен. 
    ///</param>
    /// <remarks>
    ///  Запрос может содержать и другие необязательные параметры.
    ///</remarks>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync
        (
            BinanceOrdersQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The caller's query object is forwarded unchanged. Its required symbol is not checked
        // here.
        return Limiter.ApiCall(() => TradingApi.GetAllOrdersAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Создать новый ордер
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrder>> NewOrderAsync
        (
            BinanceNewOrderQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The order is sent once per delegate invocation, so anything that re-invokes the delegate
        // would submit the order again.
        return Limiter.ApiCall(() => TradingApi.NewOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Запросить параметры существующего ордера
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrder>> QueryOrder
        (
            BinanceOrderQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // This line changes the caller's object itself. OrderType stays null after the call
        // returns, so a reused instance loses its earlier value.
        queryParams.OrderType = null;
        return Limiter.ApiCall(() => TradingApi.QueryOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Отменить существующий ордер на торговой паре
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync
        (
            BinanceCancelOrderQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // As in QueryOrder, OrderType is cleared on the caller's instance before the cancel
        // request is sent, and the change persists afterwards.
        queryParams.OrderType = null;
        return Limiter.ApiCall(() => TradingApi.CancelOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Отменить все ордера для указанного инструмента
    /// </summary>
    /// <param name="symbol">Код инструмента</param>
    /// <param name="isIsolated">
    ///  для кросс-маржинального счета передайте "FALSE", для изолированного маржинального
    ///  счета передайте "TRUE"
    ///</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync
        (
            string symbol,
            bool? isIsolated,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The second constructor argument is passed as null, so only the symbol and the optional
        // isIsolated flag define which orders are cancelled.
        return Limiter.ApiCall(
            () => TradingApi.CancelAllOrdersAsync(
                new BinanceCancelAllOrdersOnSymbolQueryParams(symbol, null) { IsIsolated = isIsolated },
                cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить торговлю по аккаунту
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    /// <remarks>
    ///  Если установлен <see cref="BinanceAccountTradesQueryParams.FromId"/>,
    ///  ответ будет содержать сделки <see cref="BinanceAccountTradesQueryParams.FromId"/> до <see cref="BinanceAccountTradesQueryParams.FromId"/>
    ///  + <see cref="BinanceAccountTradesQueryParams.Limit"/>.
    ///  Если <see cref="BinanceAccountTradesQueryParams.FromId"/> не установлен, ответ будет содержать
    ///  результаты <see cref="BinanceAccountTradesQueryParams.Limit"/> с конца.
    ///  Эти два параметра взаимоисключающие (<see cref="BinanceAccountTradesQueryParams.FromId"/>
    ///  имеет приоритет, так что запрос
    ///  с установленным <see cref="BinanceAccountTradesQueryParams.FromId"/>
    ///  вернет только 500 последних сделок
    ///  не зависимо от значения <see cref="BinanceAccountTradesQueryParams.Limit"/>, установленного или
    ///  нет).
    ///</remarks>
    public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync
        (
            BinanceAccountTradesQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The caller's query object is forwarded unchanged. How FromId and Limit interact is left
        // to the server, as described in the remarks above.
        return Limiter.ApiCall(() => TradingApi.GetAccountTradesAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Отправить новый ордер OCO
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceOCO>> NewOcoAsync
        (
            BinanceNewOCOQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The OCO parameters go through without local checks, and the call is counted against the
        // Spot bucket like single orders.
        return Limiter.ApiCall(() => TradingApi.NewOcoAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, priority), cancellation);
    }

    /// <summary>
    /// Получить историю депозитов
    /// </summary>
    /// <param name="from">Unix-время в мсек, с которого выводится история</param>
    /// <param name="to">Unix-время в мсек, до которого выводится история</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceDeposit[]>> GetDepositHistoryAsync
        (
            long from,
            long to,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The deposit history call is counted against the MarginIP bucket, not Spot. The from and
        // to values are copied into StartTime and EndTime without a range check.
        return Limiter.ApiCall(() => TradingApi.GetDepositHistoryAsync(
            new BinanceDepositHistoryQueryParams
            {
                StartTime = from,
                EndTime = to
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
    }

    /// <summary>
    /// Получить историю выводов средств
    /// </summary>
    /// <param name="from">Unix-время в мсек, с которого выводится история</param>
    /// <param name="to">Unix-время в мсек, до которого выводится история</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync
        (
            long from,
            long to,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The withdrawal history call is also counted against the MarginIP bucket. Here too the
        // from and to values are copied into StartTime and EndTime without checking their order.
        return Limiter.ApiCall(() => TradingApi.GetWithdrawHistoryAsync(
            new BinanceWithdrawHistoryQueryParams
            {
                StartTime = from,
                EndTime = to
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
    }

    /// <summary>
    /// Выполнить трансфер
    /// </summary>
    /// <param name="queryParams">Параметры запроса</param>
    /// <param name="priority">Приоритет вызова API Binance</param>
    /// <param name="cancellation">Токен отмены операции</param>
    public Task<BinanceResponse<BinanceTransferResult>> TransferAsync
        (
            BinanceTransferQueryParams queryParams,
            BinanceRequestPriority priority,
            CancellationToken cancellation
        )
    {
        // The transfer is counted against the MarginIP bucket rather than Spot. The caller's query
        // object is forwarded unchanged.
        return Limiter.ApiCall(() => TradingApi.TransferAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
    }
    #endregion
    #endregion
}
