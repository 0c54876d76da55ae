// The classes that src/MelviRio/MelviRio.cs calls (FeedAuthManager, FeedLoginResult, FeedConnectionType,
// FeedDataVendor, FeedTradingAccessor, FeedTradingVendor, and through aliases the guards AssemblyResolver and
// AuthenticodeValidator); they are absent, and are joined here to the part's own classes: the login (Authorization),
// the dxFeed data vendor (MelviRioDataVendor.cs), the wire client (WSSClient), the trading vendor (ProtoApi.ProtoVendor) and
// the integrity guards (PluginIntegrity).
using System.Reflection;
using MelviRio;

namespace 낗
{
    internal enum FeedConnectionType
    {
        Demo,
        Live,
    }

    /// <summary>The login result: the login reply and whether it gave a token.</summary>
    internal class FeedLoginResult
    {
        public FeedLoginResult(AuthInfo authInfo) => this.AuthInfo = authInfo;

        public AuthInfo AuthInfo { get; }

        public bool IsSuccess => string.IsNullOrEmpty(this.AuthInfo?.Message) && !string.IsNullOrEmpty(this.AuthInfo?.Token);

        public string Message => this.AuthInfo?.Message;

        internal static Environments ToEnvironment(FeedConnectionType type) => type == FeedConnectionType.Demo ? Environments.demo : Environments.live;
    }

    /// <summary>Logs in through the part's Authorization.</summary>
    internal class FeedAuthManager
    {
        public FeedLoginResult 낿(string user, string password, FeedConnectionType type, CancellationToken token)
            => new(new Authorization().Get(user, password, FeedLoginResult.ToEnvironment(type), token));
    }

    /// <summary>The assembly guard: the file must carry a valid signature (PluginIntegrity.SignatureCheck).</summary>
    internal static class 낗냩
    {
        public static void 낿(string path) => PluginIntegrity.SignatureCheck.EnsureSigned(path);
    }

    /// <summary>The build guard: both assemblies of one product and version (PluginIntegrity.AssemblyIdentityCheck).</summary>
    internal static class 낗낔
    {
        public static void 낿(Assembly core, Assembly own) => PluginIntegrity.AssemblyIdentityCheck.EnsureSameIdentity(core, own);
    }

    /// <summary>The dxFeed data vendor of a login (MelviRioDataVendor.cs).</summary>
    internal class FeedDataVendor : MelviRioDataVendor, TradingPlatform.BusinessLayer.Integration.IHistoryVendor,
        TradingPlatform.BusinessLayer.Integration.IQuoteVendor, TradingPlatform.BusinessLayer.Integration.ISymbolVendor,
        TradingPlatform.BusinessLayer.Integration.IVolumeAnalysisVendor
    {
        /// <summary>The sub-vendor's key in the connection.</summary>
        public string Key { get; set; }

        public FeedDataVendor(FeedLoginResult login, FeedConnectionType type) : base(login.AuthInfo, FeedLoginResult.ToEnvironment(type))
        {
        }
    }

    /// <summary>The wire client of a login: the trading socket address and token from the login reply.</summary>
    internal class FeedTradingAccessor
    {
        public FeedTradingAccessor(FeedLoginResult login, string environment, bool isTraceLogsEnabled)
        {
            this.Client = new WSSClient(new Config { Wss = login.AuthInfo.Wss, Token = login.AuthInfo.Token }, environment, isTraceLogsEnabled);
        }

        public WSSClient Client { get; }
    }
}

namespace 낗
{
    /// <summary>
    /// The trading vendor MelviRio.cs registers: the part's ProtoApi.ProtoVendor over the login's wire client.
    /// </summary>
    internal class FeedTradingVendor : MelviRio.ProtoApi.ProtoVendor, TradingPlatform.BusinessLayer.Integration.ITradingVendor
    {
        /// <summary>The sub-vendor's key in the connection.</summary>
        public string Key { get; set; }

        public FeedTradingVendor(FeedTradingAccessor accessor, FeedDataVendor dataVendor)
            : base(new ProtoClient(accessor.Client), new NordetiaClient(accessor.Client))
        {
            this.Accessor = accessor;
            this.DataVendor = dataVendor;
        }

        public FeedTradingAccessor Accessor { get; }

        public FeedDataVendor DataVendor { get; }

        /// <summary>Use the dxFeed naming of plain stock symbols.</summary>
        public bool 낒넉냘 { get; set; }
    }
}
