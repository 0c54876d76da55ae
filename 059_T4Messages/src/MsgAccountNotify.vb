' Carries a text notification for one account, with acknowledgment and importance flags, as a
' versioned Message. The parameterless constructor prepares an outgoing instance at local version
' 2. The byte-array constructor passes the sender's version and payload to the base class for
' parsing. BuildMessageBytes and ParseMessageBytes share one field order, and BuildMessageXML
' renders the same fields as attributes of one element.
Imports System.IO
Imports System.Text

Public Class MsgAccountNotify
    Inherits Message

    ''' <summary>
    ''' Version 2 appended the Important flag after AckRequired.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

#Region "Data"
    Public AccountID As String              ' Account
    Public Text As String
    Public AckRequired As Boolean
    Public Important As Boolean
#End Region

#Region "Constructors"
    'This constructor is used to build a MsgAccountNotify to be sent
    Public Sub New()
        MyBase.New(MessageType.AccountNotify, MessageCategory.Account, mciMessageVersion)
    End Sub

    'This constructor is used to parse a MsgAccountNotify from an incoming message
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.AccountNotify, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub
#End Region

    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Text = ""
        AckRequired = False
        Important = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loBytes As New MemoryStream
        Dim loWriter As New BinaryWriter(loBytes, Encoding.UTF8)

        loWriter.Write(Message.IfNull(AccountID, ""))
        loWriter.Write(Message.IfNull(Text, ""))
        ' BinaryWriter writes each Boolean as one byte, so a version-2 payload ends with two flag
        ' bytes after the two length-prefixed strings.
        loWriter.Write(AckRequired)
        loWriter.Write(Important)

        Return loBytes.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loBytes As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loBytes, Encoding.UTF8)

        ' Account IDs are upper-cased on receipt, so "acct9" arrives as "ACCT9"; Text keeps its
        ' case.
        AccountID = UCase(loReader.ReadString)
        Text = loReader.ReadString
        AckRequired = loReader.ReadBoolean

        ' A version-1 payload ends after AckRequired, and reading another byte would hit the end
        ' of the stream, so those senders get Important = False.
        If MessageVersion > 1 Then
            Important = loReader.ReadBoolean
        Else
            Important = False
        End If
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loNode, "Text", Text)
        XMLUtil.SaveAttribute(loNode, "AckRequired", AckRequired.ToString)
        XMLUtil.SaveAttribute(loNode, "Important", Important.ToString)
        Return loNode.OuterXml
    End Function
End Class
