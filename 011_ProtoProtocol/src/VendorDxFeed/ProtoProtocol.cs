/*
 * Defines the integer codes for protocol message kinds and for the type of a connection, control
 * or quote.
 */
namespace VendorDxFeed
{
    internal enum Protocol : int
    {
        Connect = 1,
        ContractReq = 2,
        ContractResp = 3,
    }

    /// <summary>
    /// Connection protocol type
    /// </summary>
    internal enum ConnectionType : int
    {
        Control = 0,
        Quote = 1,
    }
}
