namespace 냶;

/// <summary>The user's API key and secret for the keyed (trading) connection.</summary>
internal interface IDeltaApiCredentials
{
    string ApiKey { get; }
    string SecretKey { get; }
}
