' Carries one account's subscribe or unsubscribe flag as an RTD message, with the account ID and
' number set through the inherited SetIDandNumber. Callers either build it from values or pass a
' version and byte payload to the base constructor. BuildMessageBytes and ParseMessageBytes must
' agree on the field order of ID, number, then flag, and BuildMessageXML renders the same three
' values as attributes.
Imports System.IO
Imports System.Text
Imports T4.Utils

Public Class MsgRTDAccountSubscribe
    Inherits MsgRTDAccountBase

    ''' <summary>
    ''' This is the version the class writes; the payload constructor passes it to the base
    ''' alongside the version the received bytes carry.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal accountid As String, ByVal number As String, ByVal subscribed As Boolean)
        MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, mciMessageVersion)
        SetIDandNumber(accountid, number)
        mbSubscribed = subscribed
    End Sub

    Protected Overrides Sub InitMessageData()
        SetIDandNumber("", "")
        mbSubscribed = False
    End Sub

    Public ReadOnly Property Subscribed As Boolean
        Get
            Return mbSubscribed
        End Get
    End Property

    Private mbSubscribed As Boolean

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream
        Dim writer As New BinaryWriter(ms, Encoding.UTF8)

        Try
            WriteShortString(writer, AccountID)
            WriteShortString(writer, AccountNumber)

            WriteBoolean(writer, mbSubscribed)

            BuildMessageBytes = ms.ToArray

        Catch ex As Exception
            ' Any write failure is rethrown with the message's ToXML text as its message and the
            ' original error as the inner exception.
            Throw New Exception(Me.ToXML, ex)
        End Try
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim reader As New BinaryReader(ms, Encoding.UTF8)

        ' VB evaluates arguments left to right, so the ID is read before the number. Only the ID
        ' is upper-cased, so "ab1" comes back as "AB1".
        SetIDandNumber(UCase(reader.ReadString), reader.ReadString)

        mbSubscribed = ReadBoolean(reader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New Xml.XmlDocument
        Dim oRoot As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        Try
            SaveAttribute(oRoot, "AccountID", AccountID)
            SaveAttribute(oRoot, "Number", AccountNumber)
            SaveAttribute(oRoot, "Subscribed", mbSubscribed)

        Catch ex As Exception
            ' On failure the exception text goes into a child Exception element, so the attributes
            ' saved before the failure are still returned.
            Dim oElement As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, "Exception", "")
            oRoot.AppendChild(oElement)
            SaveAttribute(oElement, "Exception", ex.ToString)
        End Try

        BuildMessageXML = oRoot.OuterXml

    End Function
End Class
