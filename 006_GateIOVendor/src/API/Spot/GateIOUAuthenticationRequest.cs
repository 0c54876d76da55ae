namespace GateIOVendor.API.Spot
{
    using GateIOVendor.API.Messages;
    using Newtonsoft.Json;

    /// <summary>
    /// Base class for authenticated requests. Contains necessary structure of payload.
    /// </summary>
    /// <seealso cref="GateIOWebSocketRequest" />
    internal class GateIOUAuthenticationRequest : GateIOWebSocketRequest
    {
        /// <summary>
        /// Every request derived from this class starts with the same Event value set here; derived
        /// constructors run after it and may rely on it.
        /// </summary>
        public GateIOUAuthenticationRequest()
        {
            this.Event = a.ac.낭냿();
        }
    }

    /// <summary>
    /// Authenticated request.
    /// </summary>
    /// <seealso cref="GateIOUAuthenticationRequest" />
    internal class GateIOAuthenticatedRequest : GateIOUAuthenticationRequest
    {
        /// <summary>
        /// Serialized under "auth"; holds method, key and signature for the request.
        /// </summary>
        private GateIOAuthentication authenticationString;
        /// <summary>
        /// Gets the authentication string.
        /// </summary>
        /// <value>
        /// The authentication string.
        /// </value>
        [JsonProperty("auth")]
        public GateIOAuthentication AuthenticationString
        {
            get => authenticationString;
            // Private setter, so the credentials are fixed once the constructor has run.
            private set => authenticationString = value;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOAuthenticatedRequest"/> class.
        /// </summary>
        /// <param name="authentication">The authentication string.</param>
        public GateIOAuthenticatedRequest(GateIOAuthentication authentication)
        {
            this.AuthenticationString = authentication;
        }
    }
}
