' Reports whether an account was deleted, as a single-version binary message of the account ID and
' a Boolean, which can also be rendered as XML.
Imports System.IO
Imports T4.Serialization
Imports System.Xml

Public Class MsgAccountDelete
    Inherits Message
    Private Const mciMessageVersion As Int16 = 1

    Public AccountID As String
    Public Deleted As Boolean

    Public Sub New()
        MyBase.New(MessageType.AccountDelete, MessageCategory.Account, MsgAccountDelete.mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.AccountDelete, MessageCategory.Account, piMessageVersion, MsgAccountDelete.mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

    ''' <summary>
    ''' The layout is a length-prefixed UTF-8 string followed by one byte for Deleted.
    ''' ParseMessageBytes reads them in the same order with no version checks, since the version
    ''' here is 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMS As New MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBinaryWriter.Write(IfNull(AccountID, ""))
        loBinaryWriter.Write(Deleted)

        Return loMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim loMS As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' AccountID is upper-cased on read, so an ID written as "abc" parses as "ABC".
        AccountID = UCase(loReader.ReadString)
        Deleted = loReader.ReadBoolean

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument
        Dim loElement As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loElement)

        SaveAttribute(loElement, "AccountID", AccountID)
        ' Deleted.ToString gives "True" or "False".
        SaveAttribute(loElement, "Deleted", Deleted.ToString)

        Return loElement.OuterXml

    End Function

End Class
