using ProtoBuf;
using System.Collections.Generic;

namespace UserSession2
{


    /// <summary_custom>
    /// «LogonRoutineServer» contains messages a server sends to a client logon routine.
    /// For more information see also
    /// «LogonRoutineClient»
    ///
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class LogonRoutineServer : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Unknown tags are kept here so a re-serialized message still carries them.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__TraderAgreementUrl;


        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary_custom>
        /// 0-1
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(1, Name = @"logon_result")]
        public LogonResult LogonResult { get; set; }

        /// <summary>
        /// The getter-only list is created with the object and is never null. The deserializer
        /// appends each received entry to it. An empty list writes nothing, and a reader then gets
        /// an empty list.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"password_requests")]
        public List<PasswordRequest> PasswordRequests { get; } = [];

        /// <summary_custom>
        /// When logon result is success the server may provide trader agreement URL.  The client should present this URL before asking
        /// username and password from the user in mandatory actions.
        ///
        /// Usually this is an URL pointing to a web page.
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(3, Name = @"trader_agreement_url")]
        [global::System.ComponentModel.DefaultValue("")]
        public string TraderAgreementUrl
        {
            // Reads "" when absent; ShouldSerializeTraderAgreementUrl shows whether a URL was
            // actually sent.
            get => __pbn__TraderAgreementUrl ?? "";
            set => __pbn__TraderAgreementUrl = value;
        }
        public bool ShouldSerializeTraderAgreementUrl() => __pbn__TraderAgreementUrl != null;

        public void ResetTraderAgreementUrl() => __pbn__TraderAgreementUrl = null;
    }


    /// <summary_custom>
    /// «PasswordChangeRoutineClient» contains messages a client sends to a password change routine.
    /// For more information see also «LogonRoutineServer» and «PasswordChangeRoutineServer».
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class PasswordChangeRoutineClient : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// An explicit false is still sent; call ResetInitPasswordChange to leave the field out.
        /// </summary>
        private bool? __pbn__InitPasswordChange;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary_custom>
        /// set true when starting to use password change procedure
        /// </summary_custom>
        [global::ProtoBuf.ProtoMember(1, Name = @"init_password_change")]
        public bool InitPasswordChange
        {
            get => __pbn__InitPasswordChange ?? default(bool);
            set => __pbn__InitPasswordChange = value;
        }
        public bool ShouldSerializeInitPasswordChange() => __pbn__InitPasswordChange != null;

        public void ResetInitPasswordChange() => __pbn__InitPasswordChange = null;

        /// <summary>
        /// Like every getter-only list here, this one is never null and gets entries appended on
        /// read. Clear it before reusing the object.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"password_responses")]
        public List<PasswordResponse> PasswordResponses { get; } = [];

        /// <summary>
        /// Null means no abort is sent. A non-null instance is written even with an empty Comment,
        /// so the receiver can see that one was sent.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"abort_password_change")]
        public AbortRoutine AbortPasswordChange { get; set; }
    }

    /// <summary_custom>
    /// «PasswordChangeRoutineServer» contains messages a server sends to a password change routine.
    /// For more information see also
    /// «LogonRoutineServer», «LogonRoutineClient» and «PasswordChangeRoutineClient»
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class PasswordChangeRoutineServer : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"password_requests")]
        public List<PasswordRequest> PasswordRequests { get; } = [];

        /// <summary>
        /// Null leaves the result off the wire. A reader gets null when none was sent.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"password_change_result")]
        public PasswordChangeResult PasswordChangeResult { get; set; }
    }

    /// <summary_custom>
    /// «AbortRoutine» contains message a client or a server can send to close the current
    /// logon routine.
    /// </summary_custom>
    [global::ProtoBuf.ProtoContract()]
    public class AbortRoutine : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__Comment;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) =>
            global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"comment")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Comment
        {
            // Reads "" both when no comment was given and when an empty one was sent.
            get => __pbn__Comment ?? "";
            set => __pbn__Comment = value;
        }
        public bool ShouldSerializeComment() => __pbn__Comment != null;

        public void ResetComment() => __pbn__Comment = null;
    }
}
