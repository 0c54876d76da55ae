/*
 * Queues Poloniex API calls on a sequential executor and turns each JSON response into a typed
 * body or an error string. ExecuteRequestAsync wraps the method and parameters in a
 * LowLevelRequest, waits for the executor to run it through the derived class's ExecuteGetRequest,
 * then reads the response text. PoloniexApiError<T> carries the outcome, and ExecuteRequest turns
 * a non-empty error into a PoloniexApiException. Exceptions raised inside the executor are passed
 * on to ExceptionOccurred subscribers, and Dispose stops the executor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.Classes.APIAdapters.PublicWebSocketModels;
using PoloniexVendor.Classes.APIAdapters.Responses.Public;
using TradingPlatform.BusinessLayer;
using Currency = PoloniexVendor.Classes.APIAdapters.Responses.Public.Currency;
using Order = PoloniexVendor.Classes.APIAdapters.Responses.Private.Order;

namespace PoloniexVendor.Classes.APIAdapters
{
    /// <summary>
    /// Holds either a parsed body or an error text; Body starts as a new T so callers get an empty
    /// object rather than null when nothing is parsed.
    /// </summary>
    internal class PoloniexApiError<T> where T : new()
    {
        private string _error;
        private T _body;
        
        [JsonProperty(PropertyName = "error")]
        public string Error
        {
            get => this._error;
            set => this._error = value;
        }

        public T Body
        {
            get => this._body;
            set => this._body = value;
        }

        public PoloniexApiError()
        {
            this.Body = new T();
        }
    }
    
    internal abstract class BasePoloniexApiAdapter : IDisposable
    {
        protected HttpClient client;
        private SequentialTasksExecutor sequentialExecutor;

        public bool Disable;
        private Action<Exception> exceptionOccurred;
        
        protected const string command = "command";
        protected const string currencyPair = "currencyPair";
        protected const string depth = "depth";
        protected const string period = "period";
        protected const string start = "start";
        protected const string end = "end";
        protected const string orderNumber = "orderNumber";
        protected const string all = "all";

        protected abstract Task ExecuteGetRequest(LowLevelRequest request);

        /// <summary>
        /// Subscribing and unsubscribing use a compare-and-swap loop, so concurrent add or remove
        /// calls retry until their combined delegate is stored, without taking a lock.
        /// </summary>
        public event Action<Exception> ExceptionOccurred
        {
            add
            {
                var prevHandler = this.exceptionOccurred;
                Action<Exception> comparand;

                do
                {
                    comparand = prevHandler;
                    var newHandler = (Action<Exception>)Delegate.Combine(comparand, value);
                    prevHandler = System.Threading.Interlocked.CompareExchange(ref this.exceptionOccurred, newHandler, comparand);
                } while ((object)prevHandler != comparand);
            }
            remove
            {
                var prevHandler = this.exceptionOccurred;
                Action<Exception> comparand;

                do
                {
                    comparand = prevHandler;
                    var newHandler = (Action<Exception>)Delegate.Remove(comparand, value);
                    prevHandler = System.Threading.Interlocked.CompareExchange(ref this.exceptionOccurred, newHandler, comparand);
                } while ((object)prevHandler != comparand);
            }
        }
        
        protected BasePoloniexApiAdapter(HttpClient client)
        {
            this.client = client;
            this._initializeSequentialExecutor();
            this.Disable = true;
        }

        /// <summary>
        /// Runs from the base constructor, so the executor is created and started before any
        /// request can be queued.
        /// </summary>
        protected virtual void _initializeSequentialExecutor()
        {
            this.sequentialExecutor = new SequentialTasksExecutor(this.ExecuteGetRequest, 6);
            this.sequentialExecutor.ExceptionOccurred += this.SequentialExecutor_ExceptionOccurred;
            this.sequentialExecutor.Start();
        }

        private void SequentialExecutor_ExceptionOccurred(Exception ex)
        {
            // If no handler is subscribed, the exception is dropped.
            this.exceptionOccurred?.Invoke(ex);
        }
        
        protected async Task<PoloniexApiError<T>> ExecuteRequestAsync<T>(string method, params KeyValue[] parameters) where T : new()
        {
            LowLevelRequest lowLevelRequest = new LowLevelRequest(method, parameters);
            PoloniexApiError<T> result = new PoloniexApiError<T>();

            try
            {
                await this.sequentialExecutor.AddRequest(lowLevelRequest);
                string response = lowLevelRequest.Response;

                JContainer container = JsonConvert.DeserializeObject<JContainer>(response);

                // An empty JSON object or array returns success with the default Body and no
                // Error.
                if (container.Count == 0)
                    return result;
                
                // For an object response this finds a top-level "error" property; array elements
                // have index paths such as "[0]", so an array is never treated as an error.
                var errorToken = container.FirstOrDefault(t => t.Path == "error");

                if(errorToken != null)
                    result.Error = errorToken.First.ToString();
                else
                    result.Body = JsonConvert.DeserializeObject<T>(response);
            }
            catch (JsonReaderException ex)
            {
                Core.Instance.Loggers.Log(ex);
                result.Error = lowLevelRequest.Response;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                result.Error = ex.Message;
            }

            return result;
        }
        
        protected T ExecuteRequest<T>(PoloniexApiError<T> error) where T : new()
        {
            // A null or empty Error counts as success, so the body is returned even if it is only
            // the default new T.
            if (!string.IsNullOrEmpty(error.Error))
                throw new PoloniexApiException(error.Error);

            return error.Body;
        }

        public void Dispose()
        {
            this.sequentialExecutor?.Stop();
        }
    }
}
