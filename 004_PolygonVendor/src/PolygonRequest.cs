/*
 * Outgoing stream requests, serialized as an "action" and a "params" string. Each subclass fixes
 * the action to a PolygonStrings value, so choosing the class chooses the command.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Runtime.Serialization;
using PolygonVendor.RestApi;
using TradingPlatform.BusinessLayer;

namespace PolygonVendor
{
    #region Request objects
    [DataContract]
    [KnownType(typeof(PolygonUnsubscribeRequest))]
    [KnownType(typeof(PolygonSubscribeRequest))]
    [KnownType(typeof(PolygonAuthRequest))]
    internal class PolygonRequest
    {
        private string _action;
        private string _params;
        [DataMember(Name = "action")]
        public virtual string Action
        {
            get { return _action; }
            set { _action = value; }
        }
        /// <summary>
        /// Params is sent as one string; nothing here shapes or validates its content.
        /// </summary>
        [DataMember(Name = "params")]
        public string Params
        {
            get { return _params; }
            set { _params = value; }
        }
    }

    [DataContract]
    internal class PolygonAuthRequest : PolygonRequest
    {
        /// <summary>
        /// Only the getter is overridden. The inherited setter still stores into _action, but every
        /// read, serialization included, gets the fixed auth action.
        /// </summary>
        public override string Action
        {
            get
            {
                return PolygonStrings.AuthAction();
            }
        }
    }

    [DataContract]
    internal class PolygonSubscribeRequest : PolygonRequest
    {
        public override string Action
        {
            get
            {
                return PolygonStrings.SubscribeAction();
            }
        }
    }

    [DataContract]
    internal class PolygonUnsubscribeRequest : PolygonRequest
    {
        public override string Action
        {
            get
            {
                return PolygonStrings.UnsubscribeAction();
            }
        }
    }
    #endregion
}
