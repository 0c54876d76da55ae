using Newtonsoft.Json;
using System.Collections.Generic;

namespace 낷
{
    /// <summary>
    /// Response recieved for a margin position query
    /// </summary>
    [JsonConverter(typeof(PositionsConverter))]
    class MarginPositionsResponse
    {
        private List<MarginPosition> positions;

        /// <summary>
        /// List of margin positions held by the account
        /// </summary>
        public List<MarginPosition> Positions
        {
            get { return positions; }
            set { positions = value; }
        }

        /// <summary>
        /// An empty list by default, so a response with no positions still gives a usable, empty
        /// Positions.
        /// </summary>
        public MarginPositionsResponse()
        {
            Positions = new List<MarginPosition>();
        }
    }
}
