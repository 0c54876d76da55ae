''' <summary>
''' Plain record of one expiry: its integer date, data string, deletion state and update details.
''' </summary>
Public Class ExpiryItem
    Public ExpiryDate As Integer
    Public Data As String
    Public Username As String
    Public UpdateTime As DateTime
    Public Deleted As Deleted
    Public UpdateType As String
    Public UpdateUser As String
End Class
