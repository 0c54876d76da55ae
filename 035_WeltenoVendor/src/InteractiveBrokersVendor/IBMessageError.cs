/*
 * An error report whose id is stored by the base type as its request id, with the code and text
 * alongside.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageError : IBMessageRequestEnd
    {
        public readonly int ErrorCode;
        public readonly string ErrorMsg;

        public IBMessageError(int id, int errorCode, string errorMsg) : base(id)
        {
            ErrorCode = errorCode;
            ErrorMsg = errorMsg;
        }
    }
}
