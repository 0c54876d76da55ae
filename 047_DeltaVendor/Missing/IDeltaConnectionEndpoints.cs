namespace 냶;

/// <summary>The exchange's REST and WebSocket base addresses a connection uses, its environment and its name.</summary>
internal interface IDeltaConnectionEndpoints
{
    string Rest { get; }
    string Ws { get; }
    bool IsTestnet { get; }
    string ConnectionName { get; }
}
