/*
 * Holds the common fields of a JSON reply (operation, type, error code, error message and a string
 * dictionary of data) and derives success from the message alone.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace 낰;

/// <summary>
/// 기본 응답 데이터
/// </summary>
internal class BaseResponse
{
    private string op;
    private string type;
    private string errorCode;
    private string errorMessage;
    private IDictionary<string, string> data;

    [JsonProperty("op")]
    public string Op
    {
        get { return op; }
        set { op = value; }
    }

    [JsonProperty("type")]
    public string Type
    {
        get { return type; }
        set { type = value; }
    }

    [JsonProperty("err-code")]
    public string ErrorCode
    {
        get { return errorCode; }
        set { errorCode = value; }
    }

    [JsonProperty("err-msg")]
    public string ErrorMessage
    {
        get { return errorMessage; }
        set { errorMessage = value; }
    }

    /// <summary>
    /// Success depends only on the error message, so a reply that carries an error code but a null
    /// or empty message still counts as successful.
    /// </summary>
    public bool IsSuccess { get => string.IsNullOrEmpty(ErrorMessage); }

    /// <summary>
    /// The data payloads from Huobi Global Exchange.
    /// </summary>
    public IDictionary<string, string> Data
    {
        get { return data; }
        set { data = value; }
    }
}
