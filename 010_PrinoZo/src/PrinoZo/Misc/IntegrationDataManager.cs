/*
 * Runs API tasks synchronously and turns their failures into an error object, so callers check an
 * out parameter instead of catching exceptions. Both CertifyData overloads block on the task. On
 * failure they log the message and convert the exception into a SoldeZaHttpResponseError. A Refit
 * ApiException keeps its HTTP status and the server's message, and any other exception gets code
 * zero. The generic overload returns default whenever it sets an error, so a null result from it
 * means failure.
 */
using SoldeZa.API;
using SoldeZa.API.Models;
using Newtonsoft.Json;
using Refit;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace PrinoZo.Misc;

internal static class IntegrationDataManager
{
    public static void CertifyData(this Task task, out SoldeZaHttpResponseError? error)
    {
        error = null;

        try
        {
            task.GetResultWithoutContextCapturing();
        }
        catch (ApiException apiEx)
        {
            PrinoZo.Log(apiEx.GetMessageRecursive());
            error = apiEx.ToAMHttpResponseError();
        }
        catch (Exception ex)
        {
            PrinoZo.Log(ex.GetMessageRecursive());
            error = ex.ToAMHttpResponseError();
        }
    }

    public static T CertifyData<T>(this Task<T> task, out SoldeZaHttpResponseError? error)
    {
        error = null;

        try
        {
            return task.GetResultWithoutContextCapturing();
        }
        catch (ApiException apiEx)
        {
            PrinoZo.Log(apiEx.GetMessageRecursive());
            error = apiEx.ToAMHttpResponseError();
        }
        catch (OperationCanceledException ex) when (ex.InnerException is not TimeoutException)
        {
            // A request cancelled by its token (Disconnect cancels the background ones) did not fail and is not
            // logged; a timeout (a TimeoutException inside) is.
            error = ex.ToAMHttpResponseError();
        }
        catch (Exception ex)
        {
            PrinoZo.Log(ex.GetMessageRecursive());
            error = ex.ToAMHttpResponseError();
        }

        // Reached only after a catch has set error, so callers such as SendSnapshot read a null
        // result as no data.
        return default!;
    }

    public static SoldeZaHttpResponseError ToAMHttpResponseError(this ApiException ex)
    {
        string msg;

        try
        {
            // A non-empty response body is parsed as SoldeZaError JSON and its Message is used.
            if (!string.IsNullOrEmpty(ex.Content))
            {
                var errmsg = JsonConvert.DeserializeObject<SoldeZaError>(ex.Content);
                msg = errmsg.Message;
            }
            else
            {
                msg = ex.GetMessageRecursive();
            }
        }
        catch
        {
            // Invalid JSON, or JSON that deserializes to null (which makes errmsg.Message throw),
            // falls back to the HTTP reason phrase.
            msg = ex.ReasonPhrase;
        }

        return new SoldeZaHttpResponseError
        {
            Code = ex.StatusCode,
            Message = msg,
        };
    }

    /// <summary>
    /// A failure outside an HTTP response has no status, so Code is 0.
    /// </summary>
    public static SoldeZaHttpResponseError ToAMHttpResponseError(this Exception ex) =>
        new()
        {
            Code = 0,
            Message = ex.GetMessageRecursive(),
        };
}
