' Abstract base for the session-layer messages. Each subclass reports its packet kind through
' PacketType, and both constructors pass through to MsgMIAXOnyx: one takes a type and category for
' a new message, the other a received version and payload.
Option Explicit On
Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public MustInherit Class MsgMIAXSesM
        Inherits MsgMIAXOnyx

        Public MustOverride ReadOnly Property PacketType() As MIAXSesMPacketType

        Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
            MyBase.New(penMsgType, penCatagory)

        End Sub


        Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, _
        ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(penMsgType, penCatagory, _
            piMessageVersion, pbData)
        End Sub


    End Class
End Namespace
