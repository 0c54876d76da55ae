/*
 * Base for the reply types, holding an error code and message.
 */
namespace 납;

internal abstract class ResponseBase
{
    private int errorCode;

    private string errorMessage;

    public int ErrorCode
    {
        get
        {
            return errorCode;
        }
        set
        {
            errorCode = value;
        }
    }

    public string ErrorMessage
    {
        get
        {
            return errorMessage;
        }
        set
        {
            errorMessage = value;
        }
    }

    /// <summary>
    /// Success depends only on ErrorMessage being null or empty. A nonzero ErrorCode with no
    /// message still counts as success.
    /// </summary>
    public bool IsSuccess
    {
        get
        {
            return string.IsNullOrEmpty(ErrorMessage);
        }
    }
}
