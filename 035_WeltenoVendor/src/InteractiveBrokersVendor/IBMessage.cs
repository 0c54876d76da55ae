namespace InteractiveBrokersVendor
{
    /// <summary>
    /// Represents the base message class for Interactive Brokers vendor messages.
    /// This abstract class serves as a foundation for specific message types related to IB events and requests.
    /// </summary>
    internal abstract class IBMessage
    {
    }
}
