/*
 * Base for strategy change requests. Its constructor sets Message and fills ParamUpdates from the
 * virtual BuildParamUpdates. That method returns an empty list here, so a subclass that does not
 * override it sends no updates.
 */
using System.Collections.Generic;
using System.Linq;

namespace 낭
{
    internal abstract class StrategyChangeRequest : OutgoingMessage
    {
        [Newtonsoft.Json.JsonProperty("STRATEGY_ID")]
        public long? StrategyId { get; set; }

        [Newtonsoft.Json.JsonProperty("PARAM_UPDATES")]
        public ParamUpdate[] ParamUpdates { get; set; }

        public StrategyChangeRequest(낭냝 order)
        {
            Message = a.v.낭냣();
            var list = BuildParamUpdates(order);
            ParamUpdates = list.ToArray();
        }

        protected virtual IList<ParamUpdate> BuildParamUpdates(낭냝 order)
        {
            return [];
        }
    }

    /// <summary>
    /// Each update pairs a multi-part PARAM_ID path with a value that is already formatted as a
    /// string.
    /// </summary>
    internal class ParamUpdate
    {
        [Newtonsoft.Json.JsonProperty("PARAM_ID")]
        public string[] ParamId { get; set; }

        [Newtonsoft.Json.JsonProperty("VALUE")]
        public string Value { get; set; }
    }
}
