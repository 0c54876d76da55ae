' Written for the build: the Optiq SBE packet-header tags, defined in no part. The numbers are the
' ones the older copy of MsgOptiqMDGApplicationBase (059) writes for these fields.
Public Enum OptiqSBEHeaderTag
    MsgType = 0
    PacketSeqNum = -1
    PacketIndex = -2
End Enum
