/*
 * Bundles the login and endpoint values that Newtonsoft.Json writes under lowercase keys such as
 * operatorID, username and useSSL. Every field is readonly and set once: credentials, host, port
 * and the SSL flag come from the constructor's arguments, while the constructor itself fills in
 * the unique ID and protocol version. MaxUpdatesPerSecond and IsDemo are init-only and marked
 * JsonIgnore, so they can be set in an object initializer but never appear in the serialized form.
 */
using Newtonsoft.Json;
using System;

namespace BellaVio.Internal {
    internal class ConnectionSettings {

        /// <summary>
        /// The only constructor copies this into version, so each instance serializes the same
        /// version value.
        /// </summary>
        private const float ProtocolVersion = 2.12F;

        private readonly string operatorId;
        private readonly string operatorPassword;
        private readonly string userName;
        private readonly string password;
        private readonly string host;
        private readonly int port;
        private readonly bool useSsl;
        private readonly string clientId;
        private readonly float version;
        private readonly int? maxUpdatesPerSecond;
        private readonly bool isDemo;

        [JsonProperty("operatorID")]
        internal string OperatorID => operatorId;

        [JsonProperty("operatorPassword")]
        internal string OperatorPassword => operatorPassword;

        [JsonProperty("username")]
        internal string UserName => userName;

        [JsonProperty("password")]
        internal string Password => password;

        [JsonProperty("host")]
        internal string Host => host;

        [JsonProperty("port")]
        internal int Port => port;

        [JsonProperty("useSSL")]
        internal bool UseSSL => useSsl;

        [JsonProperty("uniqueID")]
        internal string ClientId => clientId;

        [JsonProperty("version")]
        internal float Version => version;

        [JsonIgnore]
        public int? MaxUpdatesPerSecond { get => maxUpdatesPerSecond; init => maxUpdatesPerSecond = value; }

        [JsonIgnore]
        public bool IsDemo { get => isDemo; init => isDemo = value; }

        public ConnectionSettings(string userName, string password, string operatorId, string operatorPassword, string host, int port, bool useSsl) {

            this.operatorId = operatorId;
            this.operatorPassword = operatorPassword;
            this.userName = userName;
            this.password = password;
            this.host = host;
            this.port = port;
            this.useSsl = useSsl;
            // A fresh GUID per instance, so two settings built from identical credentials still
            // serialize different uniqueID values.
            clientId = Guid.NewGuid().ToString();
            version = ProtocolVersion;
        }
    }
}
