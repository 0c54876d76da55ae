namespace 낙;

using BinanceAPI.Clients.Models;
using BinanceAPI.Models;

/// <summary>Waits for an API call and splits its response into content and error.</summary>
internal static class 낙내
{
    /// <summary>
    /// The content of the response, or default with the error set when the call failed. A call that throws (or is
    /// cancelled) gives an error carrying the exception's message.
    /// </summary>
    public static T 낿<T>(Task<BinanceResponse<T>> task, out BinanceError error)
    {
        try
        {
            var response = task.GetAwaiter().GetResult();
            error = response?.Error;
            return response == null ? default : response.Content;
        }
        catch (Exception ex)
        {
            error = new BinanceError { Message = ex.Message };
            return default;
        }
    }
}
