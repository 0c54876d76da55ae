' Defines two account subscription messages. MsgAccountProfitSubscribe carries an account ID, a
' subscription level, an implied-spread flag, a list of position filter strings and a list of rank
' windows. Each list is written as a 7-bit count followed by its items. MsgAccountSubscribe keeps
' accounts with their last-update values in a dictionary keyed by account ID. Both callers and
' ParseMessageBytes fill it through Add, so repeated IDs collapse. Fields added in later versions
' are read only when MessageVersion allows, and otherwise get fixed defaults.
#If Not CF Then
Imports System.Xml
Imports System.IO
#End If

Public Class MsgAccountProfitSubscribe
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

#Region "Enumerations"

    ''' <summary>
    ''' Sent as an integer via CInt and cast back with CType without a range check, so an unknown
    ''' number becomes an unnamed SubscribeType value. InitMessageData does not set Subscribe, so it
    ''' starts at None (0).
    ''' </summary>
    Public Enum SubscribeType
        None = 0
        Full = 1
        PLOnly = 2
    End Enum

    Public Enum SortDirection
        Ascending = 0
        Descending = 1
    End Enum

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.AccountProfitSubscribe, MessageCategory.Account, mciMessageVersion)

    End Sub

    Protected Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Int16)
        MyBase.New(penType, penCategory, piMessageVersion)

    End Sub

#If CF Then
#Else
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountProfitSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub
#End If

#End Region

#Region "Fields"

    Public AccountId As String
    Public Subscribe As SubscribeType

    Public Property ImpliedSpreadPositions As Boolean

    Public PositionFilter As List(Of String)

    ''' <summary>
    ''' Each entry is a window described by a direction, a start and a count.
    ''' </summary>
    Public RankFilters As List(Of RankFilter)

#End Region

#Region "Methods"

    ''' <summary>
    ''' BuildMessageBytes reads Count on both lists without a null check, so they must not be
    ''' Nothing when the message is built.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountId = ""
        ImpliedSpreadPositions = False
        PositionFilter = New List(Of String)
        RankFilters = New List(Of RankFilter)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        oBw.Write(AccountId)
        Message.Write7BitInt(oBw, CInt(Subscribe))
        oBw.Write(ImpliedSpreadPositions)
        ' Count prefix for the filter list. ParseMessageBytes reads this number and then exactly
        ' that many strings. For example, filters {"A","B"} are written as 2, then "A", then "B".
        Message.Write7BitInt(oBw, PositionFilter.Count)
        For Each ProductFilterIter As String In PositionFilter
            oBw.Write(ProductFilterIter)
        Next
        Message.Write7BitInt(oBw, RankFilters.Count)
        For Each sortIter As RankFilter In RankFilters
            Write7BitInt(oBw, CInt(sortIter.Direction))
            Write7BitInt(oBw, sortIter.Start)
            Write7BitInt(oBw, sortIter.Count)
        Next
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        AccountId = oBr.ReadString()
        Subscribe = CType(Message.Read7BitInt(oBr), SubscribeType)
        ImpliedSpreadPositions = oBr.ReadBoolean
        PositionFilter = New List(Of String)
        Dim countProductFilters As Integer = Message.Read7BitInt(oBr)
        For CountProductFiltersIter As Integer = 0 To countProductFilters - 1
            PositionFilter.Add(oBr.ReadString)
        Next
        RankFilters = New List(Of RankFilter)
        Dim sortCount As Integer = Message.Read7BitInt(oBr)
        For sortIter As Integer = 0 To sortCount - 1
            ' The object initializer evaluates its members in the order listed, so the three reads
            ' happen as Direction, Start, Count, matching the write order. Reordering the members
            ' would swap the values.
            RankFilters.Add(New RankFilter With {.Direction = CType(Message.Read7BitInt(oBr), SortDirection), .Start = Message.Read7BitInt(oBr), .Count = Message.Read7BitInt(oBr)})
        Next
    End Sub

    Public Class RankFilter
        Public Direction As SortDirection
        Public Start As Integer
        Public Count As Integer
    End Class

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountId)
        XMLUtil.SaveAttribute(oRoot, "Subscribe", CType(Subscribe, Integer))
        XMLUtil.SaveAttribute(oRoot, "ImpliedSpreadPositions", ImpliedSpreadPositions)
        XMLUtil.SaveAttribute(oRoot, "PositionFilter", String.Join(",", PositionFilter))
        ' Each window is shown as Direction:Start~Count, using the enum name, and the windows are
        ' joined with commas. For example, Descending from 0 for 10 gives "Descending:0~10".
        ' Subscribe, by contrast, is saved as its number.
        XMLUtil.SaveAttribute(oRoot, "RankFilter", String.Join(",", RankFilters.Select(Function(r) String.Format("{0}:{1}~{2}", r.Direction, r.Start, r.Count))))
        Return oRoot.OuterXml

    End Function

#End Region

End Class

Public Class MsgAccountSubscribe
    Inherits Message

    ''' <summary>
    ''' Version 3 added DueToConnection and version 4 added CacheAccount, both appended after the
    ''' account list.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 4

    Private moList As Dictionary(Of String, Account)

    Public Subscribe As AccountBuffer
    Public DueToConnection As Boolean
    Public CacheAccount As Boolean

#Region "Methods"

    Public Sub New()
        MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, mciMessageVersion)

    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub

    ''' <summary>
    ''' Keeps the first entry for an ID. Add("X",5) followed by Add("X",9) leaves LastUpdate 5. A
    ''' Nothing ID makes the Dictionary call throw. Add and Count need moList to have been created
    ''' by InitMessageData or ParseMessageBytes.
    ''' </summary>
    Public Sub Add(psAccountID As String, plLastUpdate As Int64)
        If Not moList.ContainsKey(psAccountID) Then
            moList.Add(psAccountID, New Account(psAccountID, plLastUpdate))
        End If
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Yields Account objects, in dictionary order, for callers to use in For Each.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return moList.Values.GetEnumerator()
    End Function

    Public Class Account
        Public ReadOnly AccountID As String
        Public ReadOnly LastUpdate As Int64

        ''' <summary>
        ''' Friend, so code outside this assembly can only get Account entries through Add.
        ''' </summary>
        Friend Sub New(psAccountID As String, plLastUpdate As Int64)
            AccountID = psAccountID
            LastUpdate = plLastUpdate
        End Sub
    End Class

    Protected Overrides Sub InitMessageData()
        moList = New Dictionary(Of String, Account)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        ' Subscribe and the list count are written as fixed 4-byte Int32 values, not with the
        ' 7-bit helpers used by MsgAccountProfitSubscribe. ParseMessageBytes reads them with
        ' ReadInt32.
        oBw.Write(Convert.ToInt32(Subscribe))
        oBw.Write(moList.Count)
        For Each oAccount As Account In moList.Values
            oBw.Write(IfNull(oAccount.AccountID, ""))
            oBw.Write(oAccount.LastUpdate)
        Next
        WriteBoolean(oBw, DueToConnection)
        WriteBoolean(oBw, CacheAccount)
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        moList = New Dictionary(Of String, Account)

        Subscribe = CType(oBr.ReadInt32, AccountBuffer)
        Dim lsAccountID As String
        Dim llLastUpdate As Int64

        ' A VB For loop evaluates its upper bound once, so the count is read a single time before
        ' any entries. A count of 0 skips the loop entirely.
        For lIndex As Integer = 0 To oBr.ReadInt32() - 1
            lsAccountID = oBr.ReadString()
            llLastUpdate = oBr.ReadInt64
            ' Going through Add means an ID repeated in the payload keeps only its first
            ' LastUpdate.
            Add(lsAccountID, llLastUpdate)
        Next

        ' Payloads older than version 3 carry no DueToConnection, so it defaults to True. Payloads
        ' older than version 4 carry no CacheAccount, which defaults to False.
        If MessageVersion > 2 Then
            DueToConnection = ReadBoolean(oBr)
        Else
            DueToConnection = True
        End If

        If MessageVersion > 3 Then
            CacheAccount = ReadBoolean(oBr)
        Else
            CacheAccount = False
        End If
    End Sub

    ''' <summary>
    ''' The root element carries the header attributes and a Count, plus one Account child element
    ''' per entry with its ID and LastUpdate.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "Subscribe", Subscribe.ToString())
        XMLUtil.SaveAttribute(oRoot, "DueToConnection", DueToConnection.ToString())
        XMLUtil.SaveAttribute(oRoot, "CacheAccount", CacheAccount.ToString())
        XMLUtil.SaveAttribute(oRoot, "Count", moList.Count.ToString())
        For Each oAccount As Account In moList.Values
            Dim oAccountElement As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "Account", "")
            oRoot.AppendChild(oAccountElement)
            XMLUtil.SaveAttribute(oAccountElement, "AccountID", oAccount.AccountID)
            XMLUtil.SaveAttribute(oAccountElement, "LastUpdate", oAccount.LastUpdate.ToString())
        Next
        Return oRoot.OuterXml

    End Function

#End Region

End Class
