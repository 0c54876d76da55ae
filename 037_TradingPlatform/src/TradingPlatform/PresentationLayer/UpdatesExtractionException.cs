/*
 * Exception type that carries only a message string.
 */
using System;

namespace TradingPlatform.PresentationLayer;

public class UpdatesExtractionException : Exception
{
    public UpdatesExtractionException(string message) : base(message) { }
}
