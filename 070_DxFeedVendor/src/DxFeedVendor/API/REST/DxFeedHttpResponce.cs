/*
 * Generic wrapper that carries a REST call's decoded content of type T and an error with its
 * reason.
 */
using Newtonsoft.Json;
using System.Net.Http;

namespace DxFeedVendor.API.REST
{
    internal class DxFeedHttpResponce<T>
    {
        public DxFeedError Error { get; set; }
        public T Content { get; set; }

        public DxFeedHttpResponce()
        {
        }
    }
}
