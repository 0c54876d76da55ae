/*
 * Stores per-user service settings as plain get/set properties: a list of allowed exchanges, a
 * symbol limit, and primary stream and history server URLs. Nothing here validates, defaults or
 * copies these values.
 */
namespace JaldeNor
{
    using System.Collections.Generic;

    public class BarChartWebServicesUserSettings
    {
        /// <summary>
        /// Stays null until a caller assigns a list, so callers must set it before enumerating it.
        /// </summary>
        private List<string> _allowedExchanges;
        public List<string> AllowedExchanges
        { get { return _allowedExchanges; } set { _allowedExchanges = value; } }

        private int _maxSymbols;
        public int MaxSymbols
        { get { return _maxSymbols; } set { _maxSymbols = value; } }

        private string _primaryStreamServerUrl;

        public string PrimaryStreamServerURL
        { get { return _primaryStreamServerUrl; } set { _primaryStreamServerUrl = value; } }

        private string _primaryHistoryServerUrl;

        public string PrimaryHistoryServerURL
        { get { return _primaryHistoryServerUrl; } set { _primaryHistoryServerUrl = value; } }
    }
}
