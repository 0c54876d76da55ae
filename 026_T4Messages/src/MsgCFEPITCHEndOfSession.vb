' Wraps a single UInt32 time value, TimeStamp, and converts it to a payload, back from one, and to
' an XML element.
Imports System.IO

'Protocol Messages do NOT have a Version as they are version free.

''' <summary>
''' End Of Session
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(45, T4.Messages.MessageType.CFEPITCHEndOfSession)>
Public Class MsgCFEPITCHEndOfSession
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' Named TimeStamp rather than the TimeOffset used by the other PITCH message classes here, and
    ''' the XML attribute uses the same name.
    ''' </summary>
    Public TimeStamp As UInt32
#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHEndOfSession, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHEndOfSession, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' TimeStamp is numeric and starts at zero, so nothing is set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)
        WritePITCHUInt32(TimeStamp, loStreamWriter)
        ' The payload is just this one value.
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            ' Bytes after the first value are ignored.
            TimeStamp = ReadPITCHUInt32(loStreamReader)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "TimeStamp", TimeStamp)

        Return oMessageNode.OuterXml

    End Function

End Class
