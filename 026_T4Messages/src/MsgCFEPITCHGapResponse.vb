' Carries the answer to a gap request: the same Unit, Sequence and Count fields plus a
' one-character Status. It converts them to a payload, back from one, and to an XML element.
' BuildMessageBytes writes Status through the PITCH string helper at width 1. ParseMessageBytes
' instead decodes that position directly as one ASCII byte, so the two directions use different
' code for Status.
Imports System.IO
Imports System.Runtime.CompilerServices

<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(4, T4.Messages.MessageType.CFEPITCHGapResponse)>
Public Class MsgCFEPITCHGapResponse
    Inherits MsgCFEPITCH

#Region " Variables "

    Public Unit As Byte
    <CLSCompliant(False)>
    Public Sequence As UInt32
    <CLSCompliant(False)>
    Public Count As UInt16
    ''' <summary>
    ''' One character wide in both directions.
    ''' </summary>
    Public Status As String

#End Region

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHGapResponse, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHGapResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    Protected Overrides Sub InitMessageData()

        ' Status starts empty; the numeric fields start at zero.
        Status = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHByte(Unit, loStreamWriter)
        WritePITCHUInt32(Sequence, loStreamWriter)
        WritePITCHUInt16(Count, loStreamWriter)
        WritePITCHString(Status, 1, loStreamWriter)

        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            Unit = ReadPITCHByte(loStreamReader)
            Sequence = ReadPITCHUInt32(loStreamReader)
            Count = ReadPITCHUInt16(loStreamReader)
            ' ReadBytes returns an empty array at end of stream instead of throwing, so a payload
            ' that stops after Count leaves Status as an empty string. Under ASCII decoding, a
            ' byte above 127 becomes '?'.
            Status = System.Text.Encoding.ASCII.GetString(loStreamReader.ReadBytes(1))
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "Unit", Me.Unit)
        XMLUtil.SaveAttribute(oMessageNode, "Sequence", Me.Sequence)
        XMLUtil.SaveAttribute(oMessageNode, "Count", Me.Count)
        ' Status is written as decoded, so it may be empty.
        XMLUtil.SaveAttribute(oMessageNode, "Status", Me.Status)

        Return oMessageNode.OuterXml

    End Function

End Class
