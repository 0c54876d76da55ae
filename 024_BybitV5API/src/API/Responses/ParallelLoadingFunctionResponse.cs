/*
 * Holds the items of one loading call together with its error text.
 */
namespace BybitV5API.API.Responses
{
    class ParallelLoadingFunctionResponse<TResult>
    {
        public TResult[] Items { get; set; }
        public string Error { get; set; }
    }
}
