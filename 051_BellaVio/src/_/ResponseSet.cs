/*
 * Gathers the replies to one request, or a single error text in place of replies. It reduces them
 * to one success flag and the first error text found.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Linq;

namespace 낭;

internal class ResponseSet<T> where T : ResponseMessage, new()
{
    private IList<T> messages;
    public IList<T> Messages { get => messages; private set => messages = value; }
    private readonly string? error;

    /// <summary>
    /// The set's own error comes first. Otherwise the first failed message with non-empty text is
    /// returned, and null means no error was found.
    /// </summary>
    public string? FormattedError
    {
        get
        {
            if (!String.IsNullOrEmpty(error))
            {
                return error;
            }

            foreach (T message in Messages)
            {
                if (!message.IsSuccess && !string.IsNullOrEmpty(message.FormattedError))
                {
                    return message.FormattedError;
                }
            }

            return null;
        }
    }

    /// <summary>
    /// With no error, an empty Messages list counts as success, because All returns true when there
    /// are no items.
    /// </summary>
    public bool IsSuccess
    {
        get
        {
            if (!String.IsNullOrEmpty(FormattedError))
            {
                return false;
            }
            return Messages.All((T x) => x.IsSuccess);
        }
    }

    public ResponseSet(IList<T> messages)
    {
        Messages = messages;
    }

    /// <summary>
    /// In the error-only form Messages becomes an empty list, so the loop in FormattedError and the
    /// All call in IsSuccess run over no items instead of hitting null.
    /// </summary>
    public ResponseSet(string error)
    {
        this.error = error;
        Messages = new List<T>();
    }
}
