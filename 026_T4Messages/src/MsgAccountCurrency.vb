' Carries an account currency with its Rate and ImportFactor as a versioned binary message that
' can also be rendered as XML. BuildMessageBytes writes the three fields in order, and
' ParseMessageBytes reads them back in the same order.
Imports System.IO
Imports T4.Serialization
Imports System.Xml

Public Class MsgAccountCurrency
    Inherits Message
    Private Const mciMessageVersion As Int16 = 2

    Public Currency As String
    Public Rate As Double
    Public ImportFactor As Double

    Public Sub New()
        MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, MsgAccountCurrency.mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, piMessageVersion, MsgAccountCurrency.mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        Currency = ""
        Rate = 1
        ImportFactor = 1

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMS As New MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBinaryWriter.Write(IfNull(Currency, ""))
        loBinaryWriter.Write(Rate)
        loBinaryWriter.Write(ImportFactor)

        Return loMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim loMS As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' Currency codes are upper-cased on read, so "usd" becomes "USD".
        Currency = UCase(loReader.ReadString)
        Rate = loReader.ReadDouble()
        ' Version 1 payloads end after Rate, so ImportFactor falls back to 1, the same default
        ' InitMessageData gives it.
        If MessageVersion > 1 Then
            ImportFactor = loReader.ReadDouble()
        Else
            ImportFactor = 1
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loElement As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loElement)

        SaveAttribute(loElement, "Currency", Currency)
        ' Double.ToString formats with the current culture, so a rate of 1.5 may appear as "1,5"
        ' on some machines.
        SaveAttribute(loElement, "Rate", Rate.ToString)
        SaveAttribute(loElement, "ImportFactor", ImportFactor.ToString)

        Return loElement.OuterXml

    End Function

End Class
