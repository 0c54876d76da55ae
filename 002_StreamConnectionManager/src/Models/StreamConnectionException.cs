/*
 * Exception wrapping a StreamConnectionError, whose Message is the record's ToString output, or
 * null without an error.
 */
namespace StreamConnectionManager.Models;

public class StreamConnectionException : Exception
{
    public StreamConnectionError Error { get; init; }
    
    public override string Message => Error?.ToString();
    
    public StreamConnectionException(StreamConnectionError error)
    {
        Error = error;
    }
}
