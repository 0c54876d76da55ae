// Stands in for: the Intrinio .NET SDK's Intrinio.SDK.Client.ApiException, thrown when the service answers with an
// error; its message carries the service's JSON error body after the call's name.
namespace Intrinio.SDK.Client
{
    public class ApiException : Exception
    {
        public ApiException(int errorCode, string message)
            : base(message)
        {
            ErrorCode = errorCode;
        }

        public int ErrorCode { get; }
    }
}
