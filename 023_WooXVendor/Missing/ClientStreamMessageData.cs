namespace Unbroken.WooXVendor
{
    /// <summary>
    /// The base of the stream's data messages (ClientOrderBookUpdateData): nothing reads a member of its own.
    /// </summary>
    internal abstract class ClientStreamMessageData
    {
    }
}
