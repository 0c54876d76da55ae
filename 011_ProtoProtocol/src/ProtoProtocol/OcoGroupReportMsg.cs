/*
 * Reports the outcome for a request id as a protobuf message: a success flag, a reason text and an
 * OCO group id. System.ComponentModel supplies the DefaultValue attribute on Reason.
 */
using System.ComponentModel;
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OcoGroupReportMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _requestId;
        private bool _success;
        /// <summary>
        /// The field starts as the empty string, so a message without tag 4 reads back as "" and
        /// not as null.
        /// </summary>
        private string _reason = "";
        private long _ocoGroupId;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get { return _requestId; }
            set { _requestId = value; }
        }

        [ProtoMember(2)]
        public bool Success
        {
            get { return _success; }
            set { _success = value; }
        }

        /// <summary>
        /// DefaultValue("") tells protobuf-net that an empty reason is the default, so an empty
        /// reason is left off the wire. Tag 4 is declared before tag 3, which does not matter,
        /// because tags and not declaration order identify the fields.
        /// </summary>
        [
            ProtoMember(4),
            DefaultValue("")
        ]
        public string Reason
        {
            get { return _reason; }
            set { _reason = value; }
        }

        [ProtoMember(3, DataFormat = DataFormat.ZigZag)]
        public long OcoGroupId
        {
            get { return _ocoGroupId; }
            set { _ocoGroupId = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
