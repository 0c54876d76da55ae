/*
 * Derivatives REST client that fetches instrument lists and candles, and opens the market socket
 * before a symbol subscription is registered. Each query hands the response message back through
 * an out parameter. It returns an empty array rather than null when the response carries no data.
 */
using System;
using System.Threading;
using CryptoComVendor.API.Enums;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using Core;

namespace Clients;

class DerivativesApiClient : ApiClient
{
    /// <summary>
    /// Reports connected when the user websocket is not in use; otherwise the state follows that
    /// socket alone.
    /// </summary>
    internal override bool IsConnected { get => !UseUserAPIWebsocket || UserSocket.IsConnected; }
    protected bool HasSubscriptions => Subscriptions.Count > 0;
    
    public DerivativesApiClient(ClientSettings settings) 
        : base(settings)
    { }
    
    public DerivativesApiClient(string url, string certificatePath, ClientSettings settings) 
        : base(url, certificatePath, settings)
    { }

    protected override void OnSymbolSubscribed(SymbolSubscription subscription)
    {
        // Opening the market socket first means it is already open by the time the base
        // subscription handling runs.
        if (MarketSocket.IsClosed)
            MarketSocket.Open();
        
        base.OnSymbolSubscribed(subscription);
    }
    
    internal DerivativeInstrument[] GetInstruments(CancellationToken cancellationToken, out string result)
    {
        var request = this.SendRequest<InstrumentsResponse>(Endpoints.RestAPI + a.o.냛(), cancellationToken);
        result = request.Message;
        return request.Result?.Instruments ?? new DerivativeInstrument[0];
    }

    internal CandleItem[] GetCandles(DerivativeInstrument instrument, CryptoComPeriod period, DateTime to, long count, CancellationToken cancellationToken, out string result)
    {
        // Builds the URL by plain string concatenation, with separator pieces between the values
        // and no escaping. The values are the instrument name, the period, the count and the end
        // time in Unix milliseconds.
        var node = string.Concat(
            Endpoints.RestAPI, a.o.낧(), 
            a.o.냲(), instrument.Name,a.o.넂(),
            a.o.냏(), period.GetEnumMember(),a.o.넂(),
            a.o.낒낭(), count,a.o.넂(),
            a.o.낒넌(), to.ToUnixMilliseconds());

        var request = this.SendRequest<DataResponse<CandleItem[]>>(node, cancellationToken);
        result = request.Message;
        return request.Result?.Data ?? new CandleItem[0];
    }
}
