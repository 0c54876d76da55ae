/*
 * Request whose params are a string-keyed dictionary, created empty so that callers can add
 * entries straight away.
 */
namespace 냶
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    class ParamsRequest : ApiRequest<IDictionary<string, object>>
    {
        public ParamsRequest()
        {
            this.Params = new Dictionary<string, object>();
        }
    }
}
