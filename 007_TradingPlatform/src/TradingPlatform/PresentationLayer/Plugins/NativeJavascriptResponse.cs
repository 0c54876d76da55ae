using System.Runtime.Serialization;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents a response from a JavaScript interaction in native UI applications.
/// </summary>
/// <remarks>This class encapsulates the outcome of a JavaScript invocation, including a success flag, a message,
/// and an optional result value.</remarks>
[DataContract]
[KnownType(typeof(object[]))]
[KnownType(typeof(Dictionary<string, object>))]
public class NativeJavascriptResponse
{
    /// <summary>
    /// Object arrays and string-keyed dictionaries are declared as known types so Result can carry
    /// them through data contract serialization.
    /// </summary>
    private string _message;
    private bool _success;
    private object _result;

    /// <summary>
    /// Contains the error message, if it exists.
    /// </summary>
    [DataMember]
    public string Message
    {
        get => _message;
        set => _message = value;
    }

    /// <summary>
    /// Indicates whether the method call was successful.
    /// </summary>
    [DataMember]
    public bool Success
    {
        get => _success;
        set => _success = value;
    }

    /// <summary>
    /// The result of the method call if the operation ended successfully
    /// </summary>
    [DataMember]
    public object Result
    {
        get => _result;
        set => _result = value;
    }
}
