' Announces a trade date for an account and market as a versioned binary message that can also be
' rendered as XML. The two IDs are written as length-prefixed UTF-8 strings followed by the date,
' and they are parsed back in that order.
Imports System.IO
Imports T4.Serialization
Imports System.Xml

Public Class MsgAccountDayChange
    Inherits Message
    Private Const mciMessageVersion As Int16 = 2

    Public AccountID As String
    Public MarketID As String
    Public TradeDate As Date

    Public Sub New()
        MyBase.New(MessageType.AccountDayChange, MessageCategory.Account, MsgAccountDayChange.mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.AccountDayChange, MessageCategory.Account, piMessageVersion, MsgAccountDayChange.mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
        MarketID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMS As New System.IO.MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBinaryWriter.Write(IfNull(AccountID, ""))
        loBinaryWriter.Write(IfNull(MarketID, ""))
        ' The date travels as its Int64 tick count, so its Kind is not carried and comes back as
        ' Unspecified.
        loBinaryWriter.Write(TradeDate.Ticks)
        Return loMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim loMS As New System.IO.MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' AccountID is upper-cased on read, while MarketID keeps its case.
        AccountID = UCase(loReader.ReadString)
        MarketID = loReader.ReadString
        ' Version 1 payloads hold only the two IDs, and TradeDate is then left unassigned because
        ' InitMessageData does not set it.
        If MessageVersion > 1 Then
            TradeDate = New Date(loReader.ReadInt64)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loElement As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loElement)

        SaveAttribute(loElement, "AccountID", AccountID)
        SaveAttribute(loElement, "MarketID", MarketID)
        SaveAttribute(loElement, "TradeDate", TradeDate.ToString)

        Return loElement.OuterXml

    End Function

End Class
