/*
 * Read-only settings contracts: endpoint and network settings for a connection, extended with
 * credential values for private access, plus a nullable two-key price lookup and a timestamp
 * contract.
 */
using System;

namespace 냂;

internal interface IConnectionSettings
{
    string Rest { get; }

    string Ws { get; }

    string PublicJWT { get; }

    bool IsTestnet { get; }

    string ConnectionName { get; }
}

/// <summary>
/// Private settings inherit every public setting and add the credential values.
/// </summary>
internal interface IPrivateConnectionSettings : IConnectionSettings
{
    string ApiKey { get; }

    string SecretKey { get; }

    string PrivateJWT { get; }
}

internal interface IPriceLookup
{
    double? GetPrimaryPrice(string p0, string p1);

    double? GetSecondaryPrice(string p0, string p1);
}

internal interface ITimedItem
{
    DateTime Time { get; }
}
