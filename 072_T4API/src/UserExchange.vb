''' <summary>
''' Holds the exchanges a user may see, keyed by exchange ID, with the market data type that the
''' login response gives for each. The list is rebuilt from scratch on each login response: every
''' exchange entry in the message is matched to an Exchange from the market data object passed at
''' construction and wrapped in a UserExchange. Lookups return Nothing for unknown IDs. Enumeration
''' yields entries in dictionary order, while GetSortedList gives a copy ordered by exchange
''' description through UserExchangeComparer.
''' </summary>
Public Class UserExchangeList
    Implements System.Collections.Generic.IEnumerable(Of UserExchange)

    Private moDic As New Generic.Dictionary(Of String, UserExchange)
    Private moData As MarketData

    Friend Sub New(ByVal poData As MarketData)
        moData = poData
    End Sub

    ''' <summary>
    ''' Key lookup uses the dictionary's default, case-sensitive string comparison.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal ExchangeID As String) As UserExchange
        Get
            Dim loItem As UserExchange = Nothing
            Me.moDic.TryGetValue(ExchangeID, loItem)
            Return loItem
        End Get
    End Property

    Public Function Contains(ByVal ExchangeID As String) As Boolean
        Return Me.moDic.ContainsKey(ExchangeID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.moDic.Count
        End Get
    End Property

    Public Function GetEnumerator() As Generic.IEnumerator(Of UserExchange) Implements Generic.IEnumerable(Of UserExchange).GetEnumerator
        Return Me.moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.moDic.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Sorting a new list leaves the dictionary untouched; each call builds a fresh copy.
    ''' </summary>
    Public Function GetSortedList() As Collections.Generic.List(Of UserExchange)
        Dim loList As New System.Collections.Generic.List(Of UserExchange)(Me.moDic.Values)
        loList.Sort(New UserExchangeComparer)
        Return loList
    End Function

    Friend Sub ProcessLoginResponse(poMessage As Messages.MsgLoginResponse2)
        ' Clearing first drops exchanges not in this response; a repeated ExchangeID within one
        ' message makes Add throw.
        Me.moDic.Clear()
        For Each loEx As T4.Messages.MsgLoginResponse2.Exchange In poMessage.Exchanges
            Dim loExchange As Exchange = moData.Exchanges.GetOrAdd(loEx)
            Me.moDic.Add(loEx.ExchangeID, New UserExchange(loExchange, loEx))
        Next
    End Sub

    Public ReadOnly Property Host As Host
        Get
            Return moData.Host
        End Get
    End Property
End Class

Public Class UserExchange
    Public ReadOnly Exchange As Exchange
    Public ReadOnly Property ExchangeID As String
        Get
            Return Me.Exchange.ExchangeID
        End Get
    End Property

    Private menMarketDataType As MarketDataType
    Public ReadOnly Property MarketDataType As MarketDataType
        Get
            Return menMarketDataType
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the market data type from the message entry; the ID and description come from the
    ''' Exchange.
    ''' </summary>
    Friend Sub New(ByVal poExchange As Exchange, ByVal poEx As T4.Messages.MsgLoginResponse2.Exchange)
        Me.Exchange = poExchange
        menMarketDataType = poEx.MarketDataType
    End Sub

End Class

Friend Class UserExchangeComparer
    Implements IComparer(Of UserExchange)

    ''' <summary>
    ''' Orders by Description with String.Compare, which is culture-sensitive; Nothing sorts before
    ''' any entry, so (Nothing, x) gives -1.
    ''' </summary>
    Public Function Compare(ByVal x As UserExchange, ByVal y As UserExchange) As Integer Implements IComparer(Of UserExchange).Compare
        If x Is y Then
            Return 0
        ElseIf x Is Nothing Then
            Return -1
        ElseIf y Is Nothing Then
            Return 1
        Else
            Return String.Compare(x.Exchange.Description, y.Exchange.Description)
        End If
    End Function
End Class
