''' <summary>
''' Shared base for chart data responses: holds RequestID, Status, Flags, CacheGenerationDate and
''' StatusMessage (starting as an empty string), and passes both constructor forms to Message
''' unchanged.
''' </summary>
Public Class MsgChartDataResponseBase
    Inherits Message

    Public RequestID As String
    Public Status As ChartRequestStatus
    Public StatusMessage As String = ""
    Public Flags As ChartDataResponseFlags
    Public CacheGenerationDate As DateTime

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short)
        MyBase.New(penMsgType, penCatagory, piMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piReadMessageVersion, piLatestMessageVersion, pbData)
    End Sub

End Class
