' Abstract base that parallels MsgMIAXSesMApplicationData. It also reports ApplicationData as its
' PacketType and asks subclasses for RequestResponseType, so the packet type alone does not tell
' the two bases apart. The constructors forward to MsgMIAXSesM, one for outgoing messages and one
' for received payloads.
Option Explicit On
Namespace MIAXOnyxAppV1

    <CLSCompliant(False)> _
    Public MustInherit Class MsgMIAXSesMApplicationDataSequenced
        Inherits MsgMIAXSesM

        Public MustOverride ReadOnly Property RequestResponseType() As OnyxRequestResponseType

        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.ApplicationData
            End Get
        End Property


#Region "Constructors"
        Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory)

            MyBase.New(penMsgType, penCategory)

        End Sub

        Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, _
            ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(penMsgType, penCatagory, _
                piMessageVersion, pbData)

        End Sub

#End Region
    End Class
End Namespace
