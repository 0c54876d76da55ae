' Carries a three-field request (Unit, Sequence and Count) and converts it to a payload, back from
' one, and to an XML element. BuildMessageBytes and ParseMessageBytes share the order Unit,
' Sequence, Count, so a change to one must be made in the other. BuildMessageXML writes the same
' three values as attributes of an element named after MessageType.
Imports System.IO
Imports System.Runtime.CompilerServices

<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(3, T4.Messages.MessageType.CFEPITCHGapRequest)>
Public Class MsgCFEPITCHGapRequest
    Inherits MsgCFEPITCH

#Region " Variables "

    Public Unit As Byte
    <CLSCompliant(False)>
    Public Sequence As UInt32
    <CLSCompliant(False)>
    Public Count As UInt16

#End Region

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHGapRequest, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHGapRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' All fields are numeric and start at zero, so nothing is set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHByte(Unit, loStreamWriter)
        WritePITCHUInt32(Sequence, loStreamWriter)
        WritePITCHUInt16(Count, loStreamWriter)

        ' The payload is Unit, Sequence and Count, with nothing after them.
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            ' Read in write order. Unit comes first here, unlike the market-data message classes,
            ' which start with a time field.
            Unit = ReadPITCHByte(loStreamReader)
            Sequence = ReadPITCHUInt32(loStreamReader)
            Count = ReadPITCHUInt16(loStreamReader)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        ' The values are written as they stand; Sequence and Count are unsigned, so they never
        ' appear negative.
        XMLUtil.SaveAttribute(oMessageNode, "Unit", Me.Unit)
        XMLUtil.SaveAttribute(oMessageNode, "Sequence", Me.Sequence)
        XMLUtil.SaveAttribute(oMessageNode, "Count", Me.Count)

        Return oMessageNode.OuterXml

    End Function

End Class
