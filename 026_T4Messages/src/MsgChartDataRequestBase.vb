''' <summary>
''' Shared base for chart data requests: holds RequestID, ExchangeID, ContractID and
''' MostRecentAllowedTime, and passes both constructor forms (new message, or received bytes with
''' read and latest versions) to Message unchanged.
''' </summary>
Public Class MsgChartDataRequestBase
    Inherits Message

    Public RequestID As String
    Public ExchangeID As String
    Public ContractID As String

    Public MostRecentAllowedTime As DateTime

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short)
        MyBase.New(penMsgType, penCatagory, piMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piReadMessageVersion, piLatestMessageVersion, pbData)
    End Sub

End Class
