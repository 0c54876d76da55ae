''' <summary>
''' Plain data holder for an ice block's type, trade type and minimum quantity.
''' </summary>
Public Class IceBlockDetail
    Public BlockType As String = ""
    Public TradeType As String = ""
    Public MinQty As Long = 0
End Class
