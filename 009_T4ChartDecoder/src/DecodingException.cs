/*
 * Exception for decoding failures that records an ErrorType category and, when known, the stream
 * offset where the failure occurred; both are fixed at construction.
 */
namespace T4ChartDecoder;

public sealed class DecodingException : Exception
{
    public ErrorType ErrorType { get; }
    public long? StreamPosition { get; }

    public DecodingException(
        string message,
        ErrorType errorType,
        long? streamPosition = null,
        Exception? innerException = null)
        : base(message, innerException)
    {
        ErrorType = errorType;
        StreamPosition = streamPosition;
    }
}
