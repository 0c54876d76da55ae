' Keeps the set of exchanges known to a MarketData instance and routes exchange and contract
' detail messages to them. ExchangeList holds each Exchange in a concurrent dictionary keyed by
' exchange ID. Login responses create or refresh entries through GetOrAdd, and incoming messages
' create a bare entry on demand before being forwarded. Each Exchange keeps its detail record and
' its ContractList, applying exchange details itself and passing contract details on to the list.
' ExchangeComparer orders exchanges by description for GetSortedList.
Imports System.Collections.Concurrent
Imports T4.Messages

Public Class Exchange
    Private moData As MarketData
    Private moDetails As New MsgLoginResponse2.Exchange
    Private moContracts As ContractList


    Friend Sub New(poData As MarketData, poEx As MsgLoginResponse2.Exchange)
        moData = poData
        moDetails = poEx
        moContracts = New ContractList(Me, moData)
    End Sub

    ''' <summary>
    ''' Used when a message names an exchange not yet known; only ExchangeID is set, so the other
    ''' properties hold defaults until a details message or login response fills them.
    ''' </summary>
    Friend Sub New(poData As MarketData, psExchangeID As String)
        moData = poData
        moDetails.ExchangeID = psExchangeID
        moContracts = New ContractList(Me, moData)
    End Sub

    ''' <summary>
    ''' Message types other than the three listed are ignored.
    ''' </summary>
    Friend Overloads Sub Message(poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.MsgExchangeDetails2
                ProcessExchangeDetails(poMessage)
            Case MessageType.MsgContractDetails2
                moContracts.ProcessContractDetails(poMessage)
            Case MessageType.MsgContractDetailsMulti
                moContracts.ProcessContractDetailsMulti(poMessage)
        End Select
    End Sub

    ''' <summary>
    ''' Updates four fields in place, leaving ExchangeID and MarketDataType as they were.
    ''' </summary>
    Private Overloads Sub ProcessExchangeDetails(poMessage As Message)
        Dim oMessage As MsgExchangeDetails2 = CType(poMessage, MsgExchangeDetails2)

        moDetails.Description = oMessage.Description
        moDetails.ContractType = oMessage.ContractType
        moDetails.Disabled = oMessage.Disabled
        moDetails.UDS = oMessage.UDS
    End Sub

    ''' <summary>
    ''' Replaces the whole detail record, including MarketDataType, while this Exchange object and
    ''' its contract list are kept.
    ''' </summary>
    Friend Overloads Sub ProcessExchangeDetails(poMessage As MsgLoginResponse2.Exchange)
        moDetails = poMessage
    End Sub

    Public ReadOnly Property ExchangeID As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return moDetails.Description
        End Get
    End Property

    Public ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property Contracts As ContractList
        Get
            Return moContracts
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property

    Public ReadOnly Property Host As Host
        Get
            Return moData.Host
        End Get
    End Property

    Public ReadOnly Property UDS As Boolean
        Get
            Return moDetails.UDS
        End Get
    End Property

    Public ReadOnly Property MarketDataType As MarketDataType
        Get
            Return moDetails.MarketDataType
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Description
    End Function

    ''' <summary>
    ''' Asks every contract to resubscribe; DeInitialiseConnectionData below is its counterpart for
    ''' each contract.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        For Each oContract In moContracts
            oContract.Resubscribe()
        Next
    End Sub

    Friend Sub DeInitialiseConnectionData()
        For Each oContact In moContracts
            oContact.DeInitialiseConnectionData()
        Next
    End Sub
End Class

Class ExchangeComparer
    Implements IComparer(Of Exchange)

    Public Function Compare(x As Exchange, y As Exchange) As Integer Implements IComparer(Of Exchange).Compare
        ' Nothing sorts before any exchange; String.Compare also treats a null Description as less
        ' than any text and compares using the current culture.
        If x Is y Then
            Return 0
        ElseIf x Is Nothing Then
            Return -1
        ElseIf y Is Nothing Then
            Return 1
        Else
            Return String.Compare(x.Description, y.Description)
        End If
    End Function
End Class

Public Class ExchangeList
    Implements IEnumerable(Of Exchange)

    Private moData As MarketData
    Private moDic As New ConcurrentDictionary(Of String, Exchange)

    Friend Sub New(poData As MarketData)
        moData = poData
    End Sub

    Friend Overloads Function GetOrAdd(poEx As MsgLoginResponse2.Exchange) As Exchange
        ' Keeps an existing Exchange object and refreshes its details instead of replacing it, so
        ' references already handed out stay valid; under contention the dictionary may run these
        ' delegates more than once.
        Return moDic.AddOrUpdate(poEx.ExchangeID, Function(key) New Exchange(moData, poEx), Function(key, existing)
                                                                                               Call existing.ProcessExchangeDetails(poEx)
                                                                                               Return existing
                                                                                           End Function)
    End Function

    Default Public ReadOnly Property Items(ExchangeID As String) As Exchange
        Get
            ' Returns Nothing rather than throwing when the ID is unknown.
            Dim oEx As Exchange = Nothing
            Call moDic.TryGetValue(ExchangeID, oEx)
            Return oEx
        End Get
    End Property

    Public Function Contains(ExchangeID As String) As Boolean
        Return moDic.ContainsKey(ExchangeID)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    Public Overloads Function GetEnumerator() As IEnumerator(Of Exchange) Implements IEnumerable(Of Exchange).GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.IEnumerable_GetEnumerator()
    End Function

    Public Function GetSortedList() As List(Of Exchange)
        ' Sorts a copy, so the dictionary and any enumeration of it are unaffected.
        Dim oList As New List(Of Exchange)(moDic.Values)
        Call oList.Sort(New ExchangeComparer)
        Return oList
    End Function

    Friend Overloads Sub Message(poMessage As Message)
        ' Only the three detail message types carry an exchange ID here; any other type leaves the
        ' ID empty and the message is dropped.
        Dim sExchangeID As String = ""
        Select Case poMessage.MessageType
            Case MessageType.MsgExchangeDetails2
                sExchangeID = CType(poMessage, MsgExchangeDetails2).ExchangeID
            Case MessageType.MsgContractDetails2
                sExchangeID = CType(poMessage, MsgContractDetails2).ExchangeID
            Case MessageType.MsgContractDetailsMulti
                sExchangeID = CType(poMessage, MsgContractDetailsMulti).ExchangeID
        End Select
        If String.IsNullOrWhiteSpace(sExchangeID) Then Exit Sub

        ' An unknown exchange is created as an ID-only entry first, so contract details that
        ' arrive before exchange details are still stored.
        moDic.GetOrAdd(sExchangeID, Function(key) New Exchange(moData, sExchangeID)).Message(poMessage)
    End Sub

    Friend ReadOnly Property Host As Host
        Get
            Return moData.Host
        End Get
    End Property
End Class
