/*
 * Response envelope with a typed result. The copying constructor lifts a plain ApiResponse into it
 * and leaves Result at its default.
 */
namespace 냶
{
    using 넌;
    using Newtonsoft.Json;

    internal class ApiResult<T> : ApiResponse
    {
        [JsonProperty("result")]
        public T Result { get; set; }

        public ApiResult() { }

        public ApiResult(ApiResponse response) : this()
        {
            this.Code = response.Code;
            this.Id = response.Id;
            this.Message = response.Message;
            this.Method = response.Method;
            this.OriginalRequest = response.OriginalRequest;
        }
    }
}
