/*
 * Binds the PARAM_UPDATES array to StrategyEvent entries exposed as StrategyParams.
 */
using Newtonsoft.Json;
using 낭;
using BellaVio.API.Contracts;

namespace BellaVio.Internal {
    internal class StrategyParamsResponse : ResponseMessage {

        [JsonProperty("PARAM_UPDATES")]
        public StrategyEvent[] StrategyParams { get; set; }
    }
}
