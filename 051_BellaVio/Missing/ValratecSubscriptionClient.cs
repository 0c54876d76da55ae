namespace BellaVio.Integration
{
    /// <summary>
    /// What the part's subscription batcher (ValratecUnsubscribeManager) sends its batches to (absent from the
    /// repository, written from that caller): the client 낭.ValratecMqttClient.
    /// </summary>
    internal interface ValratecSubscriptionClient
    {
        void UpdateSubscriptions(IEnumerable<string> symbols, global::BellaVio.API.ValratecSubscriptionType type, bool unsubscribe);
    }
}
