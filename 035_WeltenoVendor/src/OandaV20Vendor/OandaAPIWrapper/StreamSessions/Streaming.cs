/*
 * Opens long-lived HTTP streams that send one JSON object per line, parses each line as T and
 * raises DataReceived for each item that isn't a heartbeat. EventsSession and RatesSession only
 * set the request URL and silence limit, and StreamSession<T> does the rest. StartSession sends
 * and returns once headers arrive, then a background task reads until the stream ends, a silence
 * timeout closes the body or Dispose cancels. When the stream stops by itself, SessionIsActive
 * turns false and SessionWasTermited fires.
 */
using OandaV20Vendor.OandaAPIWrapper.DataTypes;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;

using System.Net.Http;
using System.Net.Http.Json;
using System.Threading;
using System.Threading.Tasks;
using Duende.IdentityModel.Client;
using OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;
using TradingPlatform.BusinessLayer;

namespace OandaV20Vendor.OandaAPIWrapper.StreamSessions
{
    /// <summary>
    /// Transaction stream for one account, ended after 25 seconds without a successfully parsed
    /// line.
    /// </summary>
    internal class EventsSession : StreamSession<Transaction>
    {
        protected override TimeSpan TimeToDiconnect => TimeSpan.FromSeconds(25);
        public EventsSession(Credentials credentials, string accountId)
        {
            this.requestUrl = $"{credentials.StreamingUri}/v3/accounts/{accountId}/transactions/stream";
        }
    }

    /// <summary>
    /// Price stream for the listed instruments, with a shorter 15-second silence limit.
    /// </summary>
    internal class RatesSession : StreamSession<Price>
    {
        protected override TimeSpan TimeToDiconnect => TimeSpan.FromSeconds(15);
        public RatesSession(Credentials credentials, string accountId, List<InstrumentOanda> instruments)
        {            
            // The ids are joined with commas and the whole list is escaped, so EUR_USD and USD_JPY
            // become instruments=EUR_USD%2CUSD_JPY. An empty list sends an empty value, and a null
            // list throws from Select.
            this.requestUrl = $"{credentials.StreamingUri}/v3/accounts/{accountId}/pricing/stream?instruments={Uri.EscapeDataString(String.Join(",", instruments.Select(i => i.Id)))}";
        }
    }

    /// <summary>
    /// T must report heartbeats, so that keep-alive lines reset the silence timer without reaching
    /// subscribers.
    /// </summary>
    internal abstract class StreamSession<T> : IDisposable where T : IHeartbeat
    {
        protected string requestUrl;

        public delegate void DataHandler(T data);
        /// <summary>
        /// Raised on the background reader task, not on the thread that called StartSession.
        /// </summary>
        public event DataHandler DataReceived;

        /// <summary>
        /// Set only after a successful parse. Its default value means nothing has been parsed yet,
        /// which disables the elapsed-time check in the loop.
        /// </summary>
        private DateTime lastReciveDataTime;

        public bool SessionIsActive { get; private set; }
        public event Action SessionWasTermited;

        protected virtual TimeSpan TimeToDiconnect => TimeSpan.FromSeconds(25);

        /// <summary>
        /// Created anew by each StartSession; a later call replaces the field without cancelling
        /// the earlier source.
        /// </summary>
        private CancellationTokenSource shutdownCts;

        protected StreamSession() { }

        /// <summary>
        /// Blocks until the response headers arrive and throws on a non-success status before any
        /// task starts. The credentials supply only the bearer token, because requestUrl already
        /// holds the address.
        /// </summary>
        public void StartSession(Credentials credentials)
        {
            this.shutdownCts = new CancellationTokenSource();
            var token = this.shutdownCts.Token;

            // A -1 ms timeout means infinite, so the client never aborts a stream that is meant to
            // stay open. Each session owns this client.
            var httpClient = new HttpClient
            {                
                Timeout = TimeSpan.FromMilliseconds(-1)
            };

            httpClient.SetBearerToken(credentials.AccessToken);
            var request = new HttpRequestMessage(HttpMethod.Get, this.requestUrl);

            // ResponseHeadersRead returns once the headers arrive, so the body is read line by
            // line instead of being buffered first.
            HttpResponseMessage response = httpClient.Send(request, HttpCompletionOption.ResponseHeadersRead, token);

            if (!response.IsSuccessStatusCode)
                throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());

            var body = response.Content.ReadAsStream(token);
            var reader = new StreamReader(body);
            SessionIsActive = true;
            var opts = new JsonSerializerOptions { NumberHandling = JsonNumberHandling.AllowReadingFromString };
            // The token given to StartNew only stops a task that hasn't started yet. Once the task
            // runs, cancellation is seen only at the checks inside the loop.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    // TimeToDiconnect without a parsed line closes the body, which also ends a read
                    // that a fully stalled stream holds here.
                    using var silence = new CancellationTokenSource(TimeToDiconnect);
                    silence.Token.Register(body.Dispose);
                    while (!reader.EndOfStream)
                    {
                        // ReadLine returns null at end of stream. A null or empty line makes
                        // Deserialize throw, and the inner catch logs it.
                        var data = reader.ReadLine();

                        // Checked right after a read returns, so a Dispose during a blocking read
                        // stops the task without parsing or raising events.
                        if (token.IsCancellationRequested)
                            return;
                        try
                        {
                            var item = JsonSerializer.Deserialize<T>(data, opts);
                            lastReciveDataTime = DateTime.UtcNow;
                            // Every parsed line, heartbeat or not, pushes the silence deadline a
                            // full TimeToDiconnect into the future.
                            silence.CancelAfter(TimeToDiconnect);
                            // A line of JSON null gives a null item, which throws here and is
                            // logged like a bad line.
                            if (item.IsHeartbeat() == false)
                                DataReceived?.Invoke(item);
                        }
                        catch (Exception e)
                        {
                            // Catches both bad lines and exceptions thrown by subscribers, logs
                            // them and keeps reading.
                            Core.Instance.Loggers.Log(e);
                        }

                        if (token.IsCancellationRequested)
                            return;

                        // Unparseable lines keep arriving without moving lastReciveDataTime. With
                        // a 15-second limit, a line read 16 seconds after the last good parse ends
                        // the session here, unless the silence timer has already closed the body.
                        if (lastReciveDataTime != default && DateTime.UtcNow - lastReciveDataTime > TimeToDiconnect)
                        {
                            this.SessionIsActive = false;
                            SessionWasTermited?.Invoke();
                            return;
                        }
                    }

                    // The server ended the stream normally, which counts as a termination unless
                    // Dispose requested the stop.
                    if (!token.IsCancellationRequested)
                    {
                        this.SessionIsActive = false;
                        SessionWasTermited?.Invoke();
                    }
                }
                catch (Exception e)
                {
                    // Also reached when the silence timer disposes the body during a read, so a
                    // stalled stream is logged and reported like any other failure.
                    Core.Instance.Loggers.Log(e);
                    this.SessionIsActive = false;
                    SessionWasTermited?.Invoke();
                }
                finally
                {
                    // The task disposes the reader, body, response and client however it ends. The
                    // body may already have been disposed by the silence timer, and Stream allows
                    // disposing it again.
                    reader.Dispose();
                    body.Dispose();
                    response.Dispose();
                    httpClient.Dispose();
                }
            }, token);
        }

        /// <summary>
        /// Only cancels the token, which the loop sees after its current ReadLine returns; the
        /// stream itself stays open. If no line arrives, the silence timer still closes the body,
        /// and that error path raises SessionWasTermited.
        /// </summary>
        public void Dispose()
        {
            if (this.shutdownCts != null)
            {
                this.shutdownCts.Cancel();
                this.shutdownCts.Dispose();
            }
            this.SessionIsActive = false;
        }
    }

}
