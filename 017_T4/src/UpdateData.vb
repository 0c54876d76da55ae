''' <summary>
''' Pairs a topic ID with its value, both fixed at construction.
''' </summary>
Public Class UpdateData
    Public ReadOnly Value As Object
    Public ReadOnly TopicID As Integer
    Public Sub New(ByVal topicid As Integer, ByVal value As Object)
        Me.TopicID = topicid
        Me.Value = value
    End Sub
End Class
