/*
 * Carries the status code and message of a failed API call back to the callers of CertifyData.
 */
using System;
using System.Net;
using TradingPlatform.BusinessLayer;

namespace PrinoZo.Misc
{
    public class SoldeZaHttpResponseError
    {
        private HttpStatusCode _code;
        private string _message;

        public HttpStatusCode Code
        {
            get => _code;
            set => _code = value;
        }

        public string Message
        {
            get => _message;
            set => _message = value;
        }

        public SoldeZaHttpResponseError()
        {
        }

        /// <summary>
        /// Code 0 marks a failure that came without an HTTP status.
        /// </summary>
        public SoldeZaHttpResponseError(Exception ex)
        {
            Code = 0;
            Message = ex.GetMessageRecursive();
        }
    }
}
