' Carries the reply to a UDS-creation request: the request ID, status detail text, the resulting
' market reference and a UDSStatus. The message is at version 2. BuildMessageBytes writes the
' three short strings and then the status, and ParseMessageBytes reads the status only when the
' payload version is above 1. The XML form lists the same four values as attributes.
Option Explicit On
Option Strict On

''' <summary>
''' API to Client (Application) - UDS creation response
''' </summary>
Public Class MsgCreateUDSResponse
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 2
#End Region

#Region " Declarations "

    Public RequestID As String
    Public StatusDetail As String
    Public MarketRef As String
    Public Status As UDSStatus

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CreateUDSResponse, T4.Messages.MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CreateUDSResponse, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    Protected Overrides Sub InitMessageData()

        RequestID = ""
        ' Status starts at the UDSStatus member with the value 0.
        Status = CType(0, UDSStatus)
        StatusDetail = ""
        MarketRef = ""

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, RequestID)
        WriteShortString(oWriter, StatusDetail)
        WriteShortString(oWriter, MarketRef)
        ' Status comes last, after the three strings, in the order ParseMessageBytes reads them,
        ' and WriteInt writes it at one-byte width.
        WriteInt(oWriter, CType(Status, Int32), IntSize.Byte)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        ' RequestID is taken as sent, with no upper-casing.
        RequestID = ReadShortString(oReader)
        StatusDetail = ReadShortString(oReader)
        MarketRef = ReadShortString(oReader)

        ' A version-1 payload ends after MarketRef, so Status is not assigned here and keeps its
        ' value from before parsing.
        If MessageVersion > 1 Then
            Status = CType(ReadInt(oReader, IntSize.Byte), UDSStatus)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(oNode, "Status", Status.ToString)
        XMLUtil.SaveAttribute(oNode, "StatusDetail", StatusDetail)
        XMLUtil.SaveAttribute(oNode, "MarketRef", MarketRef)

        Return oNode.OuterXml

    End Function

#End Region

End Class
