// Stands in for: the trading platform's open API server that 035's miriNexV20Vendor connects to (miriNexConnector:
// TLS over TCP, each message a 4-byte big-endian length and a protobuf ProtoMessage {payloadType, Payload,
// clientMsgId}). It answers the requests the vendor's miriNexClient sends: application auth (client id/secret),
// account list by access token, account auth, trader, asset classes, assets, symbol categories, light symbols,
// symbols by id, subscribe/unsubscribe spots (a subscription is answered, then the symbol's spot events follow,
// without a clientMsgId, as events are), trend bars of a period between two times (1-minute bars made from the
// server's price path) and reconcile (no positions or orders). A wrong secret or token, or an unknown request,
// answers ProtoOAErrorRes. Heartbeats get no answer. It listens on 127.0.0.1 on a free port with a self-signed
// certificate for 127.0.0.1, which Trust() adds to the current user's root store (removed on Dispose), since the
// vendor accepts only certificates that validate.
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using miriNex.ProtoFiles;
using ProtoBuf;

namespace miriNexServer;

public sealed class miriNexTestServer : IDisposable
{
    public const long AccountId = 7001;
    private readonly string clientId, clientSecret, accessToken;
    private readonly TcpListener listener;
    private readonly X509Certificate2 certificate;
    private readonly CancellationTokenSource cts = new();
    private readonly List<SslStream> streams = new();
    private bool trusted;

    public int Port { get; }

    /// <summary>Symbols served: id, name, base asset, quote asset, mid price in 1e-5 units.</summary>
    public List<(long Id, string Name, long BaseAsset, long QuoteAsset, long Price)> Symbols { get; } = new()
    {
        (1, "EURUSD", 1, 2, 108_000),
        (2, "GBPUSD", 3, 2, 126_000),
    };

    public miriNexTestServer(string clientId, string clientSecret, string accessToken)
    {
        this.clientId = clientId;
        this.clientSecret = clientSecret;
        this.accessToken = accessToken;
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=127.0.0.1", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var san = new SubjectAlternativeNameBuilder();
        san.AddIpAddress(IPAddress.Loopback);
        req.CertificateExtensions.Add(san.Build());
        req.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        req.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));
        using var cert = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1));
        this.certificate = X509CertificateLoader.LoadPkcs12(cert.Export(X509ContentType.Pfx), null);
        this.listener = new TcpListener(IPAddress.Loopback, 0);
        this.listener.Start();
        this.Port = ((IPEndPoint)this.listener.LocalEndpoint).Port;
        _ = Task.Run(this.AcceptLoop);
    }

    /// <summary>Adds the server's certificate to the current user's trusted roots (removed on Dispose).</summary>
    public void Trust()
    {
        using var store = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        store.Add(X509CertificateLoader.LoadCertificate(this.certificate.RawData));
        this.trusted = true;
    }

    private async Task AcceptLoop()
    {
        while (!this.cts.IsCancellationRequested)
        {
            TcpClient client;
            try { client = await this.listener.AcceptTcpClientAsync(this.cts.Token); }
            catch { return; }
            _ = Task.Run(() => this.Serve(client));
        }
    }

    private void Serve(TcpClient client)
    {
        using var ssl = new SslStream(client.GetStream(), false);
        try
        {
            ssl.AuthenticateAsServer(this.certificate);
            lock (this.streams) this.streams.Add(ssl);
            var len = new byte[4];
            while (!this.cts.IsCancellationRequested)
            {
                ssl.ReadExactly(len);
                var data = new byte[BitConverter.ToInt32(len.Reverse().ToArray())];
                ssl.ReadExactly(data);
                var msg = Serializer.Deserialize<ProtoMessage>(new MemoryStream(data));
                this.Handle(ssl, msg);
            }
        }
        catch { }
        finally { lock (this.streams) this.streams.Remove(ssl); }
    }

    private static T Read<T>(ProtoMessage m) => Serializer.Deserialize<T>(new MemoryStream(m.Payload ?? Array.Empty<byte>()));

    private static void Send(SslStream ssl, ProtoOAPayloadType type, object payload, string clientMsgId)
    {
        var body = new MemoryStream();
        Serializer.Serialize(body, payload);
        var envelope = new MemoryStream();
        Serializer.Serialize(envelope, new ProtoMessage { payloadType = (uint)type, Payload = body.ToArray(), clientMsgId = clientMsgId });
        var bytes = envelope.ToArray();
        lock (ssl)
        {
            ssl.Write(BitConverter.GetBytes(bytes.Length).Reverse().ToArray());
            ssl.Write(bytes);
            ssl.Flush();
        }
    }

    private static void Error(SslStream ssl, string code, string description, string id)
        => Send(ssl, ProtoOAPayloadType.ProtoOaErrorRes, new ProtoOAErrorRes { errorCode = code, Description = description }, id);

    private void Handle(SslStream ssl, ProtoMessage m)
    {
        var id = m.clientMsgId;
        switch ((ProtoOAPayloadType)m.payloadType)
        {
            case ProtoOAPayloadType.ProtoOaApplicationAuthReq:
                var app = Read<ProtoOAApplicationAuthReq>(m);
                if (app.clientId == this.clientId && app.clientSecret == this.clientSecret)
                    Send(ssl, ProtoOAPayloadType.ProtoOaApplicationAuthRes, new ProtoOAApplicationAuthRes(), id);
                else
                    Error(ssl, "CH_CLIENT_AUTH_FAILURE", "Client authentication failed", id);
                break;
            case ProtoOAPayloadType.ProtoOaGetAccountListByAccessTokenReq:
                var list = Read<ProtoOAGetAccountListByAccessTokenReq>(m);
                if (list.accessToken != this.accessToken) { Error(ssl, "CH_ACCESS_TOKEN_INVALID", "Invalid access token", id); break; }
                Send(ssl, ProtoOAPayloadType.ProtoOaGetAccountListByAccessTokenRes, new ProtoOAGetAccountListByAccessTokenRes
                {
                    accessToken = list.accessToken,
                    ctidTraderAccounts = { new ProtoOACtidTraderAccount { ctidTraderAccountId = AccountId } }
                }, id);
                break;
            case ProtoOAPayloadType.ProtoOaAccountAuthReq:
                var acc = Read<ProtoOAAccountAuthReq>(m);
                if (acc.accessToken != this.accessToken || acc.ctidTraderAccountId != AccountId) { Error(ssl, "CH_ACCESS_TOKEN_INVALID", "Account not authorized", id); break; }
                Send(ssl, ProtoOAPayloadType.ProtoOaAccountAuthRes, new ProtoOAAccountAuthRes { ctidTraderAccountId = AccountId }, id);
                break;
            case ProtoOAPayloadType.ProtoOaTraderReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaTraderRes, new ProtoOATraderRes
                {
                    ctidTraderAccountId = AccountId,
                    Trader = new ProtoOATrader { ctidTraderAccountId = AccountId, Balance = 1_000_000, depositAssetId = 2 }
                }, id);
                break;
            case ProtoOAPayloadType.ProtoOaAssetClassListReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaAssetClassListRes, new ProtoOAAssetClassListRes { assetClasses = { new ProtoOAAssetClass { Id = 1 } } }, id);
                break;
            case ProtoOAPayloadType.ProtoOaAssetListReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaAssetListRes, new ProtoOAAssetListRes
                {
                    Assets = { new() { assetId = 1, Name = "EUR", displayName = "EUR" }, new() { assetId = 2, Name = "USD", displayName = "USD" }, new() { assetId = 3, Name = "GBP", displayName = "GBP" } }
                }, id);
                break;
            case ProtoOAPayloadType.ProtoOaSymbolCategoryListReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaSymbolCategoryListRes, new ProtoOASymbolCategoryListRes { symbolCategories = { new ProtoOASymbolCategory { Id = 10, assetClassId = 1, Name = "Majors" } } }, id);
                break;
            case ProtoOAPayloadType.ProtoOaSymbolsListReq:
                var res = new ProtoOASymbolsListRes();
                foreach (var s in this.Symbols)
                    res.Symbols.Add(new ProtoOALightSymbol { symbolId = s.Id, symbolName = s.Name, Enabled = true, baseAssetId = s.BaseAsset, quoteAssetId = s.QuoteAsset, symbolCategoryId = 10, Description = s.Name });
                Send(ssl, ProtoOAPayloadType.ProtoOaSymbolsListRes, res, id);
                break;
            case ProtoOAPayloadType.ProtoOaSymbolByIdReq:
                var byId = Read<ProtoOASymbolByIdReq>(m);
                var full = new ProtoOASymbolByIdRes();
                foreach (var s in this.Symbols.Where(s => byId.symbolIds?.Contains(s.Id) == true))
                    full.Symbols.Add(new ProtoOASymbol { symbolId = s.Id, Digits = 5, minVolume = 100_000, maxVolume = 10_000_000_000, stepVolume = 100_000 });
                Send(ssl, ProtoOAPayloadType.ProtoOaSymbolByIdRes, full, id);
                break;
            case ProtoOAPayloadType.ProtoOaSubscribeSpotsReq:
                var sub = Read<ProtoOASubscribeSpotsReq>(m);
                Send(ssl, ProtoOAPayloadType.ProtoOaSubscribeSpotsRes, new ProtoOASubscribeSpotsRes { ctidTraderAccountId = sub.ctidTraderAccountId }, id);
                foreach (var s in this.Symbols.Where(s => sub.symbolIds?.Contains(s.Id) == true))
                    Send(ssl, ProtoOAPayloadType.SpotEvent, new ProtoOASpotEvent { ctidTraderAccountId = sub.ctidTraderAccountId, symbolId = s.Id, Bid = (ulong)(s.Price - 1), Ask = (ulong)(s.Price + 1) }, null);
                break;
            case ProtoOAPayloadType.ProtoOaUnsubscribeSpotsReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaUnsubscribeSpotsRes, new ProtoOAUnsubscribeSpotsRes(), id);
                break;
            case ProtoOAPayloadType.ProtoOaGetTrendbarsReq:
                var bars = Read<ProtoOAGetTrendbarsReq>(m);
                var sym = this.Symbols.FirstOrDefault(s => s.Id == bars.symbolId);
                if (sym.Id == 0) { Error(ssl, "SYMBOL_NOT_FOUND", "Unknown symbol", id); break; }
                var reply = new ProtoOAGetTrendbarsRes { Period = bars.Period, symbolId = bars.symbolId };
                // One-minute bars on whole minutes in [from, to); the price path rises 1e-5 a minute.
                for (long min = (bars.fromTimestamp + 59_999) / 60_000; min * 60_000 < bars.toTimestamp; min++)
                {
                    long low = sym.Price + min % 100;
                    reply.Trendbars.Add(new ProtoOATrendbar { utcTimestampInMinutes = (uint)min, Low = low, deltaOpen = 1, deltaClose = 2, deltaHigh = 3, Volume = 10 });
                }
                Send(ssl, ProtoOAPayloadType.ProtoOaGetTrendbarsRes, reply, id);
                break;
            case ProtoOAPayloadType.ProtoOaReconcileReq:
                Send(ssl, ProtoOAPayloadType.ProtoOaReconcileRes, new ProtoOAReconcileRes { ctidTraderAccountId = AccountId }, id);
                break;
            default:
                if (m.payloadType == (uint)ProtoPayloadType.HeartbeatEvent)
                    break;
                Error(ssl, "UNSUPPORTED_MESSAGE", "Unsupported message " + m.payloadType, id);
                break;
        }
    }

    public void Dispose()
    {
        this.cts.Cancel();
        this.listener.Stop();
        lock (this.streams) foreach (var s in this.streams) s.Dispose();
        if (this.trusted)
        {
            using var store = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Remove(X509CertificateLoader.LoadCertificate(this.certificate.RawData));
        }
        this.certificate.Dispose();
    }
}
