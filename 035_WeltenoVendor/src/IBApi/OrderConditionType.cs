/*
 * Integer codes for the condition kinds an order may carry; the value 2 has no member.
 */
namespace IBApi
{
        /// <summary>
        /// Order condition types.
        /// </summary>
        public enum OrderConditionType
        {
            Price = 1,
            Time = 3,
            Margin = 4,
            Execution = 5,
            Volume = 6,
            PercentCange = 7
        }
}
