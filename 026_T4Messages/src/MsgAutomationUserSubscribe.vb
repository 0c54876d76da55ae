' Carries a set of users, each an ID with a LastUpdate value, plus a Subscribe setting and two
' flags. Users are held in a private dictionary keyed by ID and enter it only through Add, which
' keeps the first entry for a repeated ID. BuildMessageBytes writes Subscribe as an Int32, then
' the user count, each ID with its Int64 LastUpdate, and finally the two flags. ParseMessageBytes
' reads that order and rebuilds the dictionary through Add, while Count and GetEnumerator expose
' the users.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgAutomationUserSubscribe : Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Immutable entry whose constructor is Friend, so code outside the assembly gets User objects
  ''' only from the enumerator.
  ''' </summary>
  Public Class User
    Public ReadOnly UserID As String
    Public ReadOnly LastUpdate As Long
    Friend Sub New(psUserID As String, plLastUpdate As Long)
      Me.UserID = psUserID
      Me.LastUpdate = plLastUpdate
    End Sub

  End Class

  ''' <summary>
  ''' Uses the default string comparer, so keys are case-sensitive: "abc" and "ABC" are two separate
  ''' users.
  ''' </summary>
  Private moList As Dictionary(Of String, User)
  Public Subscribe As AutomationUserBuffer
  Public DueToConnection As Boolean
  Public CacheAutomationUser As Boolean

  Public Sub New()
    MyBase.New(MessageType.AutomationUserSubscribe, MessageCategory.Account, mciMessageVersion)
  End Sub
  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.AutomationUserSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Sub Add(psUserID As String, plLastUpdate As Long)
    ' A repeated ID is ignored rather than updated: Add("U1", 5) then Add("U1", 9) leaves one user
    ' with LastUpdate 5.
    If Not moList.ContainsKey(psUserID) Then
      moList.Add(psUserID, New User(psUserID, plLastUpdate))
    End If
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Count = moList.Count
    End Get
  End Property

  ''' <summary>
  ''' Yields User objects from the dictionary's values, the same sequence that BuildMessageBytes and
  ''' BuildMessageXML walk.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim loEnumerator As IEnumerator = moList.Values.GetEnumerator()
    GetEnumerator = loEnumerator
  End Function

  Protected Overrides Sub InitMessageData()
    moList = New Dictionary(Of String, User)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMemoryStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

    ' CInt stores the AutomationUserBuffer value in four bytes, which ParseMessageBytes reads back
    ' with ReadInt32.
    loWriter.Write(CInt(Subscribe))
    loWriter.Write(moList.Count)

    For Each loUser As User In moList.Values
      WriteShortString(loWriter, loUser.UserID)
      loWriter.Write(loUser.LastUpdate)
    Next

    ' The flags come after the user list, so they can only be read once the whole list has been
    ' consumed.
    WriteBoolean(loWriter, DueToConnection)
    WriteBoolean(loWriter, CacheAutomationUser)

    Return loMemoryStream.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMemoryStream As New MemoryStream(pbData)
    Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)

    moList = New Dictionary(Of String, User)
    Subscribe = loBinaryReader.ReadInt32

    For lnIndex As Integer = 0 To loBinaryReader.ReadInt32 - 1
      Dim lsUserID As String = ReadShortString(loBinaryReader)
      Dim llLastUpdate As Long = loBinaryReader.ReadInt64
      Add(lsUserID, llLastUpdate)
    Next

    DueToConnection = ReadBoolean(loBinaryReader)
    CacheAutomationUser = ReadBoolean(loBinaryReader)

  End Sub


  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)
    XMLUtil.SaveAttribute(lXMLNode, "Subscribe", Subscribe.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "DueToConnection", DueToConnection.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "CacheAutomationUser", CacheAutomationUser.ToString)
    XMLUtil.SaveAttribute(lXMLNode, "Count", moList.Count.ToString)
    For Each loUser As User In moList.Values
      Dim lAcctNode As XmlNode
      lAcctNode = lXMLdoc.CreateNode(XmlNodeType.Element, "User", "")
      lXMLNode.AppendChild(lAcctNode)
      XMLUtil.SaveAttribute(lAcctNode, "UserID", loUser.UserID)
      XMLUtil.SaveAttribute(lAcctNode, "LastUpdate", loUser.LastUpdate.ToString)
    Next
    Return lXMLNode.OuterXml
  End Function

End Class
