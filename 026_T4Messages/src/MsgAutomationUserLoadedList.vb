' Carries a list of user IDs with two flags, Complete and Loaded. The byte form is Complete,
' Loaded, a four-byte user count and then each ID written with WriteShortString. ParseMessageBytes
' reads the same sequence and uses the count to know how many IDs follow. BuildMessageXML puts the
' flags and the count on the root element and adds one User child per ID, in list order.
Imports System.IO
Imports System.Text
Imports System.Xml


Public Class MsgAutomationUserLoadedList : Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public Users As List(Of String)
  Public Complete As Boolean
  Public Loaded As Boolean


  Public Sub New()
    MyBase.New(MessageType.AutomationUserLoadedList, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.AutomationUserLoadedList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Complete = False
    ' A new message starts with Loaded True, Complete False and an empty, non-null list, so it can
    ' be built without further setup.
    Loaded = True
    Users = New List(Of String)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMemoryStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

    loWriter.Write(Complete)
    loWriter.Write(Loaded)
    loWriter.Write(Users.Count)

    For Each User As String In Users
      WriteShortString(loWriter, User)
    Next

    Return loMemoryStream.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMemoryStream As New MemoryStream(pbData)
    Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)

    ' Parsing replaces the list, so any IDs held before parsing are discarded rather than merged.
    Users = New List(Of String)

    Complete = loBinaryReader.ReadBoolean
    Loaded = loBinaryReader.ReadBoolean

    ' The upper bound is evaluated once when the loop starts, so ReadInt32 consumes the count
    ' exactly once; a count of 0 gives 0 To -1 and reads no IDs.
    For lnIndex As Integer = 0 To loBinaryReader.ReadInt32 - 1
      Users.Add(ReadShortString(loBinaryReader))
    Next

  End Sub


  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)

    XMLUtil.SaveAttribute(lXMLNode, "Complete", Complete)
    XMLUtil.SaveAttribute(lXMLNode, "Loaded", Loaded)
    XMLUtil.SaveAttribute(lXMLNode, "Count", Users.Count)

    For Each loUser As String In Users
      Dim lAcctNode As XmlNode
      lAcctNode = lXMLdoc.CreateNode(XmlNodeType.Element, "User", "")
      lXMLNode.AppendChild(lAcctNode)
      XMLUtil.SaveAttribute(lAcctNode, "UserID", loUser)
    Next

    Return lXMLNode.OuterXml

  End Function
End Class
