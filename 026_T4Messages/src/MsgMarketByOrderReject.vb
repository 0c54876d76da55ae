' Reports that a market-by-order request was rejected, naming the market and giving the session
' time and market mode at rejection. It inherits MarketID and MarketIdent from MsgMarketBase and
' encodes them compactly: the integer ident is always written, and the string ID only when the
' ident is 0. Time and mode follow as 7-bit encoded values.
Option Explicit On
Option Strict On

''' <summary>
''' API to Client (order routing) - Sent when a market by order is rejected.
''' </summary>
Public Class MsgMarketByOrderReject
    Inherits MsgMarketBase

#Region "constants"
    Private Const mciMessageVersion As Short = 1
#End Region

#Region " Declarations "

    ''' <summary>
    ''' Reject session time
    ''' </summary>
    Public Time As Date
    ''' <summary>
    ''' The market mode at reject time.
    ''' </summary>
    Public Mode As MarketMode

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.MarketByOrderReject, T4.Messages.MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.MarketByOrderReject, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    ''' <summary>
    ''' Nothing is set here, so MarketID stays Nothing and the other fields stay at their type
    ''' defaults until assigned or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Write7BitInt(oWriter, MarketIdent)
        ' For example, ident 0 writes a zero and then the MarketID string, while ident 42 writes
        ' only 42 and leaves MarketID out entirely.
        If MarketIdent = 0 Then
            WriteShortString(oWriter, MarketID)
        End If
        Write7BitDatetime(oWriter, Time)
        Write7BitInt(oWriter, CType(Me.Mode, Int32))

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        MarketIdent = Read7BitInt(oReader)
        ' This test must mirror the one in BuildMessageBytes. With a nonzero ident, MarketID is
        ' not read and keeps its earlier value.
        If MarketIdent = 0 Then
            MarketID = ReadShortString(oReader)
        End If
        Time = Read7BitDatetime(oReader)
        Me.Mode = CType(Read7BitInt(oReader), T4.MarketMode)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oNode, "MarketIdent", MarketIdent)
        ' Date.ToString formats with the current culture, so the text of this attribute varies by
        ' machine.
        XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(oNode, "Mode", Mode.ToString)

        Return oNode.OuterXml

    End Function

#End Region

End Class
