using ProtoBuf;

namespace UserSession2
{

    /// <summary_custom>
    /// «Logon and LogonResult Messages» are used to logon a "Client Session" and logon result.
    ///
    /// Logon Message
    ///
    /// A client initiate Logon by sending a Logon payload.
    ///
    /// direction: C->S
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class Logon : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// SessionSettings is declared as uint[], so these values travel there as their numbers, 1
        /// or 2, and need a cast both ways. Each array element is written as its own tag-11 entry.
        /// A null or empty array writes nothing. Keep the numbers stable; the ProtoEnum names are
        /// only the schema names.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum SessionSetting
        {

            [global::ProtoBuf.ProtoEnum(Name = @"SESSION_SETTING_ALLOW_SESSION_RESTORE")]
            SessionSettingAllowSessionRestore = 1,

            [global::ProtoBuf.ProtoEnum(Name = @"SESSION_SETTING_ALLOW_SESSION_JOIN")]
            SessionSettingAllowSessionJoin = 2,
        }

        /// <summary>
        /// The backing fields are nullable or reference types so that a field that was never set
        /// can be told apart from one set to its default. Null means the field is left off the
        /// wire; any other value, including "" or 0, is sent.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__UserName;
        private string __pbn__Password;
        private string __pbn__AccessToken;
        private string __pbn__PartnerToken;
        private string __pbn__OneTimePassword;
        private string __pbn__PrivateLabel;
        private string __pbn__ClientAppId;
        private bool? __pbn__DropConcurrentSession;
        private uint? __pbn__MaxCollapsingLevel;
        private uint? __pbn__ProtocolVersionMinor;
        private uint? __pbn__ProtocolVersionMajor;
        private uint? __pbn__MarketDataBandwidth;
        private string __pbn__DialectId;
        private string __pbn__Fingerprint;
        private string __pbn__OperatingSystem;
        private string __pbn__Browser;
        private string __pbn__DeviceModel;

        /// <summary>
        /// Holds fields whose tags this class does not know, so they survive if a received message
        /// is written out again.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary_custom>
        /// the user name to log in as
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(1, Name = @"user_name")]
        [global::System.ComponentModel.DefaultValue("")]
        public string UserName
        {
            // An unset name and an empty one both read as ""; use ShouldSerializeUserName to tell
            // them apart.
            get => __pbn__UserName ?? "";
            set => __pbn__UserName = value;
        }
        /// <summary>
        /// protobuf-net finds this method by its name pattern. Only null is skipped, so a name
        /// explicitly set to "" is still sent.
        /// </summary>
        public bool ShouldSerializeUserName() => __pbn__UserName != null;

        /// <summary>
        /// Returns the field to unset, so it reads "" and is omitted. Assigning null through the
        /// setter has the same effect.
        /// </summary>
        public void ResetUserName() => __pbn__UserName = null;

        /// <summary_custom>
        /// the password
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(2, Name = @"password")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Password
        {
            get => __pbn__Password ?? "";
            set => __pbn__Password = value;
        }
        public bool ShouldSerializePassword() => __pbn__Password != null;

        public void ResetPassword() => __pbn__Password = null;

        /// <summary>
        /// Tags identify fields on the wire, not their position in the class, so AccessToken sits
        /// at 14 and PartnerToken at 19. Never change or reuse an existing number. Tags 1 to 19 are
        /// all taken, so a new field starts at 20.
        /// </summary>
        [global::ProtoBuf.ProtoMember(14, Name = @"access_token")]
        [global::System.ComponentModel.DefaultValue("")]
        public string AccessToken
        {
            get => __pbn__AccessToken ?? "";
            set => __pbn__AccessToken = value;
        }
        public bool ShouldSerializeAccessToken() => __pbn__AccessToken != null;

        public void ResetAccessToken() => __pbn__AccessToken = null;

        /// <summary_custom>
        /// Authorization token supplied by the token issuer.
        /// Usually provided by the partner operating Client Application.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(19, Name = @"partner_token")]
        [global::System.ComponentModel.DefaultValue("")]
        public string PartnerToken
        {
            get => __pbn__PartnerToken ?? "";
            set => __pbn__PartnerToken = value;
        }
        public bool ShouldSerializePartnerToken() => __pbn__PartnerToken != null;

        public void ResetPartnerToken() => __pbn__PartnerToken = null;

        /// <summary_custom>
        /// contains a one time password (OTP) used after a password reset.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(3, Name = @"one_time_password")]
        [global::System.ComponentModel.DefaultValue("")]
        public string OneTimePassword
        {
            get => __pbn__OneTimePassword ?? "";
            set => __pbn__OneTimePassword = value;
        }
        public bool ShouldSerializeOneTimePassword() => __pbn__OneTimePassword != null;

        public void ResetOneTimePassword() => __pbn__OneTimePassword = null;

        /// <summary_custom>
        /// if you belong to special group using dedicated brands
        /// then just put it here otherwise leave it empty
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(4, Name = @"private_label")]
        [global::System.ComponentModel.DefaultValue("")]
        public string PrivateLabel
        {
            get => __pbn__PrivateLabel ?? "";
            set => __pbn__PrivateLabel = value;
        }
        public bool ShouldSerializePrivateLabel() => __pbn__PrivateLabel != null;

        public void ResetPrivateLabel() => __pbn__PrivateLabel = null;

        /// <summary_custom>
        /// will be attached to trade execution reports
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(5, Name = @"client_app_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ClientAppId
        {
            get => __pbn__ClientAppId ?? "";
            set => __pbn__ClientAppId = value;
        }
        public bool ShouldSerializeClientAppId() => __pbn__ClientAppId != null;

        public void ResetClientAppId() => __pbn__ClientAppId = null;

        /// <summary_custom>
        /// will be checked and displayed if client version
        /// does not match its actual value
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(6, Name = @"client_version", IsRequired = true)]
        public string ClientVersion { get; set; }

        /// <summary_custom>
        /// session eviction in SSO_MULTILOGIN
        /// (see: session_type field)
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(7, Name = @"drop_concurrent_session")]
        public bool DropConcurrentSession
        {
            // Unset reads false, yet an explicit false is still sent, because only null is
            // skipped.
            get => __pbn__DropConcurrentSession ?? default(bool);
            set => __pbn__DropConcurrentSession = value;
        }
        public bool ShouldSerializeDropConcurrentSession() => __pbn__DropConcurrentSession != null;

        public void ResetDropConcurrentSession() => __pbn__DropConcurrentSession = null;

        /// <summary_custom>
        /// The collapsing level requested from server,
        ///
        /// value //Level
        ///   0 //all the updates will be sent
        /// 255 //calculate level by bandwidth and number of server updates
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(8, Name = @"max_collapsing_level")]
        public uint MaxCollapsingLevel
        {
            // A value of 0 asks for every update, and 255 leaves the level to bandwidth and update
            // count. An unset level also reads 0, but nothing is sent, so the server sees an
            // absent field rather than 0.
            get => __pbn__MaxCollapsingLevel ?? default(uint);
            set => __pbn__MaxCollapsingLevel = value;
        }
        public bool ShouldSerializeMaxCollapsingLevel() => __pbn__MaxCollapsingLevel != null;

        public void ResetMaxCollapsingLevel() => __pbn__MaxCollapsingLevel = null;

        /// <summary_custom>
        /// Client application guidelines compatibility version (minor)
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(9, Name = @"protocol_version_minor")]
        public uint ProtocolVersionMinor
        {
            // Minor and major are separate optional fields, so setting one never sends the other;
            // each reads 0 while unset.
            get => __pbn__ProtocolVersionMinor ?? default(uint);
            set => __pbn__ProtocolVersionMinor = value;
        }
        public bool ShouldSerializeProtocolVersionMinor() => __pbn__ProtocolVersionMinor != null;

        public void ResetProtocolVersionMinor() => __pbn__ProtocolVersionMinor = null;

        /// <summary_custom>
        /// Client application guidelines compatibility version (major)
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(10, Name = @"protocol_version_major")]
        public uint ProtocolVersionMajor
        {
            get => __pbn__ProtocolVersionMajor ?? default(uint);
            set => __pbn__ProtocolVersionMajor = value;
        }
        public bool ShouldSerializeProtocolVersionMajor() => __pbn__ProtocolVersionMajor != null;

        public void ResetProtocolVersionMajor() => __pbn__ProtocolVersionMajor = null;

        /// <summary_custom>
        /// setting to allow session restore or join based on session allowing settings, see also
        /// - user_name
        /// - session_type
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(11, Name = @"session_settings")]
        public uint[] SessionSettings { get; set; }

        /// <summary_custom>
        /// price update rate in bytes/seconds
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(12, Name = @"market_data_bandwidth")]
        public uint MarketDataBandwidth
        {
            // The value is in bytes per second. Unset reads 0 and is not sent, whereas an explicit
            // 0 is sent.
            get => __pbn__MarketDataBandwidth ?? default(uint);
            set => __pbn__MarketDataBandwidth = value;
        }
        public bool ShouldSerializeMarketDataBandwidth() => __pbn__MarketDataBandwidth != null;

        public void ResetMarketDataBandwidth() => __pbn__MarketDataBandwidth = null;

        /// <summary_custom>
        /// requested dialect
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(13, Name = @"dialect_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string DialectId
        {
            get => __pbn__DialectId ?? "";
            set => __pbn__DialectId = value;
        }
        public bool ShouldSerializeDialectId() => __pbn__DialectId != null;

        public void ResetDialectId() => __pbn__DialectId = null;

        /// <summary_custom>
        /// Client host fingerprint.  Sent in  HTTP Header 'TR-Fingerprint' or 'X-TR-Fingerprint'
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(15, Name = @"fingerprint")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Fingerprint
        {
            get => __pbn__Fingerprint ?? "";
            set => __pbn__Fingerprint = value;
        }
        public bool ShouldSerializeFingerprint() => __pbn__Fingerprint != null;

        public void ResetFingerprint() => __pbn__Fingerprint = null;

        /// <summary_custom>
        /// Client operating system.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(16, Name = @"operating_system")]
        [global::System.ComponentModel.DefaultValue("")]
        public string OperatingSystem
        {
            get => __pbn__OperatingSystem ?? "";
            set => __pbn__OperatingSystem = value;
        }
        public bool ShouldSerializeOperatingSystem() => __pbn__OperatingSystem != null;

        public void ResetOperatingSystem() => __pbn__OperatingSystem = null;

        /// <summary_custom>
        /// Browser user agent string
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(17, Name = @"browser")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Browser
        {
            get => __pbn__Browser ?? "";
            set => __pbn__Browser = value;
        }
        public bool ShouldSerializeBrowser() => __pbn__Browser != null;

        public void ResetBrowser() => __pbn__Browser = null;

        /// <summary_custom>
        /// Client device model
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(18, Name = @"device_model")]
        [global::System.ComponentModel.DefaultValue("")]
        public string DeviceModel
        {
            get => __pbn__DeviceModel ?? "";
            set => __pbn__DeviceModel = value;
        }
        public bool ShouldSerializeDeviceModel() => __pbn__DeviceModel != null;

        public void ResetDeviceModel() => __pbn__DeviceModel = null;
    }

    /// <summary_custom>
    /// LogonResult Message
    ///
    /// The «LogonResult» sent from server to a client to notify the logon result.
    ///
    /// direction: S->C
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class LogonResult : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// The codes are not contiguous: 0, then 101 and 103 to 108. result_code is a plain uint
        /// rather than this enum, so a code missing from this list still deserializes. Compare with
        /// a cast such as (uint)ResultCode.ResultCodeSuccess.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum ResultCode
        {

            /// <summary>
            /// Success is 0, which is also a uint's default. result_code is IsRequired, so
            /// protobuf-net writes it even at 0.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_SUCCESS")]
            ResultCodeSuccess = 0,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_FAILURE")]
            ResultCodeFailure = 101,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_NO_ONETIME_PASSWORD")]
            ResultCodeNoOnetimePassword = 103,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_PASSWORD_EXPIRED")]
            ResultCodePasswordExpired = 104,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_CONCURRENT_SESSION")]
            ResultCodeConcurrentSession = 105,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_REDIRECTED")]
            ResultCodeRedirected = 106,


            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_ROUTINE_ERROR")]
            ResultCodeRoutineError = 107,

            [global::ProtoBuf.ProtoEnum(Name = @"RESULT_CODE_ACCESS_TOKEN_EXPIRED")]
            ResultCodeAccessTokenExpired = 108,

        }
        /// <summary>
        /// The same pattern applies here: a null backing field means the field is omitted, and the
        /// getter returns "" or 0 instead of null.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__SessionToken;
        private string __pbn__TextMessage;
        private string __pbn__RedirectUrl;
        private int? __pbn__UserId;
        private uint? __pbn__InactivityTimeout;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary_custom>
        /// result_code: SUCCESS, FAILURE,
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public uint result_code { get; set; }

        /// <summary_custom>
        /// client agent must respect this field for server synchronisation
        ///
        /// srv_time = base_time + utc_date
        ///
        /// contains the time from start of day up to 1 millisecond precision,
        /// a Zero value means base_time cannot be determined by users.
        ///
        /// the utc_date contains the date happened this logon.
        ///
        /// @see MarketDataSnapshotFullRefresh
        /// Message which is the only message describing the means of calculating
        /// utc timestamp with millisecond precision.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(2, Name = @"base_time", IsRequired = true)]
        public string BaseTime { get; set; }

        /// <summary_custom>
        /// session token that is mandatory after logon.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(3, Name = @"session_token")]
        [global::System.ComponentModel.DefaultValue("")]
        public string SessionToken
        {
            // Reads "" both when the server sent no token and when it sent an empty one;
            // ShouldSerializeSessionToken tells them apart.
            get => __pbn__SessionToken ?? "";
            set => __pbn__SessionToken = value;
        }
        public bool ShouldSerializeSessionToken() => __pbn__SessionToken != null;

        public void ResetSessionToken() => __pbn__SessionToken = null;

        /// <summary_custom>
        /// in case other than SUCCESS, the message may contain some
        /// explanation regarding the logon result.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(4, Name = @"text_message")]
        [global::System.ComponentModel.DefaultValue("")]
        public string TextMessage
        {
            // Reads "" when absent, so the absence of text says nothing about the result code.
            get => __pbn__TextMessage ?? "";
            set => __pbn__TextMessage = value;
        }
        public bool ShouldSerializeTextMessage() => __pbn__TextMessage != null;

        public void ResetTextMessage() => __pbn__TextMessage = null;

        [global::ProtoBuf.ProtoMember(5, Name = @"redirect_url")]
        [global::System.ComponentModel.DefaultValue("")]
        public string RedirectUrl
        {
            get => __pbn__RedirectUrl ?? "";
            set => __pbn__RedirectUrl = value;
        }
        public bool ShouldSerializeRedirectUrl() => __pbn__RedirectUrl != null;

        public void ResetRedirectUrl() => __pbn__RedirectUrl = null;

        /// <summary_custom>
        /// Client application guidelines compatibility version (minor)
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(6, Name = @"protocol_version_minor", IsRequired = true)]
        public uint ProtocolVersionMinor { get; set; }

        /// <summary_custom>
        /// Client application guidelines compatibility version (major)
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(7, Name = @"protocol_version_major", IsRequired = true)]
        public uint ProtocolVersionMajor { get; set; }

        /// <summary_custom>
        /// user_id
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(8, Name = @"user_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public int UserId
        {
            // TwosComplement writes a plain varint, so a negative id takes 10 bytes on the wire.
            // Changing DataFormat changes the encoding, so both ends must use the same one. Unset
            // reads 0.
            get => __pbn__UserId ?? default(int);
            set => __pbn__UserId = value;
        }
        public bool ShouldSerializeUserId() => __pbn__UserId != null;

        public void ResetUserId() => __pbn__UserId = null;

        /// <summary_custom>
        /// Authentication Server's time since *nix epoch,
        /// represented as number of milliseconds.
        /// See «LogonResult»/«base_time» if optional base_time and srv_time
        /// combination is needed.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(9, Name = @"server_time", DataFormat = global::ProtoBuf.DataFormat.TwosComplement, IsRequired = true)]
        public long ServerTime { get; set; }

        /// <summary_custom>
        /// >0: use this value as session time-out to prevent service
        /// from terminating your session due inactivity time.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(10, Name = @"inactivity_timeout")]
        public uint InactivityTimeout
        {
            // An absent timeout and a timeout of 0 both read 0. Only a value above 0 counts as a
            // timeout, so test for > 0 rather than presence.
            get => __pbn__InactivityTimeout ?? default(uint);
            set => __pbn__InactivityTimeout = value;
        }
        public bool ShouldSerializeInactivityTimeout() => __pbn__InactivityTimeout != null;

        public void ResetInactivityTimeout() => __pbn__InactivityTimeout = null;
    }
}
