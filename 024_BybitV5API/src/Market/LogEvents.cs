namespace BybitV5API.Market;

/// <summary>
/// Event on log message
/// </summary>
/// <param name="message">Message text</param>
/// <param name="isError">Is this message an error</param>
public delegate void BybitOnLogEventHandler(string message, bool isError);
