' Carries a set of accounts, a Subscribe reason code and a DueToConnection flag, keyed by account
' ID so that each ID is stored once. Callers fill the set with Add and read it through Count and
' GetEnumerator. BuildMessageBytes and BuildMessageXML serialize the set, and ParseMessageBytes
' rebuilds the dictionary from scratch. In the binary form all ID/number pairs come first and the
' parent firms follow as a separate block, and the reader pairs the two blocks by position.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' Subscribe - Flag that indicates why an account's information is needed
''' </summary>
Public Class MsgAccountExchangeSubscribe
   Inherits Message

   ' 1 initial version
   ' 2 added parent firm to the account information, resending info due to parsing error
   Private Const mciMessageVersion As Short = 2

   ''' <summary>
   ''' The dictionary uses the default case-sensitive string comparer. It is created by
   ''' InitMessageData and replaced on every parse, so Add, Count and GetEnumerator raise a null
   ''' reference if neither of those has run.
   ''' </summary>
   Private moList As Dictionary(Of String, Account)
   Public Subscribe As AccountBuffer
   Public DueToConnection As Boolean ' Flag used for snapshot only

   Public Sub New()
      MyBase.New(MessageType.AccountExchangeSubscribe, MessageCategory.Account, MsgAccountExchangeSubscribe.mciMessageVersion)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.AccountExchangeSubscribe, MessageCategory.Account, piMessageVersion, MsgAccountExchangeSubscribe.mciMessageVersion, pbData, True)
   End Sub

   ''' <summary>
   ''' Keeps the first entry for an ID, so a later Add with the same ID is ignored even if it has a
   ''' different number or parent firm. A Nothing ID makes the dictionary throw
   ''' ArgumentNullException.
   ''' </summary>
   Public Sub Add(ByVal psAccountID As String, ByVal psAccountNumber As String, ByVal psParentFirm As String)
      If Not moList.ContainsKey(psAccountID) Then
         moList.Add(psAccountID, New Account(psAccountID, psAccountNumber, psParentFirm))
      End If
   End Sub

   Public ReadOnly Property Count() As Integer
      Get
         Return moList.Count
      End Get
   End Property

   Public Overloads Function GetEnumerator() As IEnumerator
      Dim enumerator As IEnumerator = moList.Values.GetEnumerator()

      Return enumerator
   End Function

   Protected Overrides Sub InitMessageData()
      moList = New Dictionary(Of String, Account)
   End Sub

   ''' <summary>
   ''' The layout is Int32 Subscribe, DueToConnection, Int32 count, the ID/number pairs, then the
   ''' parent firms. With accounts A and B the stream is Subscribe, flag, 2, A.ID, A.Number, B.ID,
   ''' B.Number, A.Firm, B.Firm.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As [Byte]()
      Dim oBuffer As MemoryStream = New MemoryStream
      Dim oWriter As BinaryWriter = New BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

      oWriter.Write(CInt(Subscribe))
      Message.WriteBoolean(oWriter, DueToConnection)

      oWriter.Write(moList.Count)
      For Each oAccount As Account In moList.Values
         Message.WriteShortString(oWriter, oAccount.AccountID)
         Message.WriteShortString(oWriter, oAccount.AccountNumber)
      Next

      ' This second pass runs over the same unchanged dictionary, so the firms come out in the
      ' same order as the pairs above. ParseMessageBytes matches them up by index.
      For Each oAccount As Account In moList.Values
         Message.WriteShortString(oWriter, oAccount.ParentFirm)
      Next

      Return oBuffer.ToArray
   End Function

   ''' <summary>
   ''' Buffers the pairs in a temporary list because the firms arrive only after all pairs, then
   ''' calls Add with the i-th pair and the i-th firm. If the payload repeats an ID, Add keeps the
   ''' first one and Count ends up below the transmitted count.
   ''' </summary>
   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

      Dim oBuffer As MemoryStream = New MemoryStream(pbData)
      Dim oReader As BinaryReader = New BinaryReader(oBuffer, System.Text.Encoding.UTF8)

      moList = New Dictionary(Of String, Account)

      Subscribe = CType(oReader.ReadInt32(), AccountBuffer)
      DueToConnection = Message.ReadBoolean(oReader)

      Dim liCount As Integer = oReader.ReadInt32()

      Dim l As List(Of Account) = New List(Of Account)

      For liIndex As Integer = 0 To liCount - 1
         Dim lsAccountID As String = Message.ReadShortString(oReader)
         Dim lsAccountNumber As String = Message.ReadShortString(oReader)
         l.Add(New Account(lsAccountID, lsAccountNumber, ""))
      Next

      ' Version-1 payloads have no parent firm block, so each account gets an empty ParentFirm.
      If MessageVersion > 1 Then
         For liIndex As Integer = 0 To liCount - 1
            Dim lsParentFirm As String = Message.ReadShortString(oReader)
            Dim a As Account = l(liIndex)
            Add(a.AccountID, a.AccountNumber, lsParentFirm)
         Next
      Else
         For liIndex As Integer = 0 To liCount - 1
            Dim a As Account = l(liIndex)
            Add(a.AccountID, a.AccountNumber, "")
         Next
      End If

   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oStartDoc As New Xml.XmlDocument
      Dim oNode As Xml.XmlNode
      oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oStartDoc.AppendChild(oNode)


      XMLUtil.SaveAttribute(oNode, "Subscribe", Subscribe.ToString)
      XMLUtil.SaveAttribute(oNode, "DueToConnection", DueToConnection.ToString)

      XMLUtil.SaveAttribute(oNode, "Count", moList.Count.ToString)
      For Each oAccount As Account In moList.Values

         Dim oChild As Xml.XmlNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
         oNode.AppendChild(oChild)
         XMLUtil.SaveAttribute(oChild, "AccountID", oAccount.AccountID)
         XMLUtil.SaveAttribute(oChild, "AccountNumber", oAccount.AccountNumber)
         XMLUtil.SaveAttribute(oChild, "ParentFirm", oAccount.ParentFirm)

      Next

      Return oNode.OuterXml
   End Function


   Public Class Account

      Public ReadOnly AccountID As String
      Public ReadOnly AccountNumber As String
      Public ReadOnly ParentFirm As String

      Public Sub New(ByVal psAccountID As String, ByVal psAccountNumber As String, ByVal psParentFirm As String)
         AccountID = psAccountID
         AccountNumber = psAccountNumber
         ParentFirm = psParentFirm
      End Sub

      ''' <summary>
      ''' Uppercases both parts and joins them with an underscore, so firm "abc" and number "12x"
      ''' give "ABC_12X". A Nothing argument throws NullReferenceException from ToUpper.
      ''' </summary>
      Public Shared Function ParentAccount(ByVal psParentFirm As String, ByVal psAccountNumber As String) As String
         Return String.Format("{0}_{1}", psParentFirm.ToUpper, psAccountNumber.ToUpper)
      End Function

      ''' <summary>
      ''' Uses this account's own fields. After a version-1 parse ParentFirm is empty, so number
      ''' "12" yields "_12".
      ''' </summary>
      Public Function ParentAccount() As String
         Return ParentAccount(ParentFirm, AccountNumber)
      End Function

   End Class


End Class
