' Event arguments carrying a dictionary of UpdateData keyed by integer, kept as passed in.
Imports System.Collections.Generic

Public Class TopicUpdateEventArgs
    Inherits EventArgs

    Public ReadOnly UpdateData As Dictionary(Of Integer, UpdateData)
    Public Sub New(ByVal updates As Dictionary(Of Integer, UpdateData))
        Me.UpdateData = updates
    End Sub
End Class
