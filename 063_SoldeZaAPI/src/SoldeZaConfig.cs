namespace SoldeZa.API
{
    public class SoldeZaConfig
    {
        /// <summary>
        /// SoldeZa API url
        /// </summary>
        public string BaseRestUrl { get; set; }

        /// <summary>
        /// SoldeZa Websocket url
        /// </summary>
        public string BaseWebSocketUrl { get; set;  }
        
        /// <summary>
        /// Demo API urls
        /// </summary>
        public static SoldeZaConfig Demo => new SoldeZaConfig
        {
            BaseRestUrl = "https://api.soldeza.com/open",
            BaseWebSocketUrl = "wss://api.soldeza.com/open/ws"
        };
        
        /// <summary>
        /// Real API urls.
        /// </summary>
        public static SoldeZaConfig Real => new SoldeZaConfig
        {
            BaseRestUrl = "https://api.soldeza.com",
            BaseWebSocketUrl = "wss://api.soldeza.com/ws"
        };
        
    }
}
