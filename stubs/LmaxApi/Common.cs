// Stand-in for the LMAX .NET API (Com.Lmax.Api): the entry point, failures, callbacks and the plain requests.
using System.Text.Json;
using System.Text.Json.Nodes;
using Com.Lmax.Api.Account;
using Com.Lmax.Api.OrderBook;

namespace Com.Lmax.Api
{
    public delegate void OnSuccess();
    public delegate void OnFailure(FailureResponse failureResponse);
    public delegate void OnLogin(ISession session);
    public delegate void OnInstructionResponse(string instructionId);
    public delegate void OnSearchResponse(List<Instrument> instruments, bool hasMoreResults);
    public delegate void OnUriResponse(Uri uri, BinaryReader reader);

    public enum ProductType { CFD_DEMO, CFD_LIVE }

    public enum TimeInForce { Unknown, FillOrKill, ImmediateOrCancel, GoodForDay, GoodTilCancelled }

    /// <summary>A failed call: a system failure carries the exception, a rejection the server's message.</summary>
    public class FailureResponse
    {
        public FailureResponse(bool isSystemFailure, string message, string description, Exception exception)
        {
            IsSystemFailure = isSystemFailure;
            Message = message;
            Description = description;
            Exception = exception;
        }

        public FailureResponse(Exception exception) : this(true, exception.Message, exception.GetType().Name, exception) { }

        public bool IsSystemFailure { get; }
        public string Message { get; }
        public string Description { get; }
        public Exception Exception { get; }
    }

    /// <summary>The API's entry point for one server address.</summary>
    public class LmaxApi
    {
        private readonly Uri baseUri;

        public LmaxApi(string url)
        {
            baseUri = new Uri(url.EndsWith("/") ? url : url + "/");
        }

        /// <summary>Logs in; the session or the failure reaches the callback on this thread.</summary>
        public void Login(LoginRequest loginRequest, OnLogin loginCallback, OnFailure failureCallback)
        {
            var transport = new Internal.HttpTransport(baseUri);
            JsonNode reply;
            try
            {
                reply = transport.Post("public/security/login", new JsonObject
                {
                    ["username"] = loginRequest.Username,
                    ["password"] = loginRequest.Password,
                    ["productType"] = loginRequest.ProductType.ToString(),
                });
            }
            catch (Exception ex)
            {
                failureCallback(ex is Internal.RejectedException r ? r.Failure : new FailureResponse(ex));
                return;
            }

            transport.SessionId = (string)reply["sessionId"];
            var details = reply["accountDetails"].Deserialize<AccountDetails>(Internal.HttpTransport.Json);
            loginCallback(new Internal.Session(transport, details));
        }
    }

    public class HeartbeatRequest
    {
        public HeartbeatRequest(string token) => Token = token;
        public string Token { get; }
    }
}

namespace LmaxClientLibrary.Exceptions
{
    /// <summary>A data source failure.</summary>
    public class DataSourceException : Exception
    {
        public DataSourceException(string message) : base(message) { }
    }
}

namespace LmaxClientLibrary.Session
{
    public enum ResultCodeEnum { Success, Failure }
}

namespace LmaxClientLibrary.Api { internal static class Namespace { } }
namespace LmaxClientLibrary.Events { internal static class Namespace { } }
namespace LmaxClientLibrary.Events.MarketData { internal static class Namespace { } }
