/*
 * Adds a change reason to position data and compares it against two values from a.ai; a null
 * ChangeReason makes either test throw.
 */
namespace 납
{
    using Newtonsoft.Json;

    internal class PositionChangeEvent : 냬.PositionData
    {   
        private string changeReason;

        [JsonProperty("changeReason")]
        public string ChangeReason
        {
            get => changeReason;
            set => changeReason = value;
        }

        public bool IsPositionChanged => ChangeReason.Equals(a.ai.낒낙());

        public bool IsMarkPriceChanged => ChangeReason.Equals(a.ai.낒낗());
    }
}
