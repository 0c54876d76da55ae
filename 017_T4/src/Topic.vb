''' <summary>
''' Abstract base for a topic whose integer ID is fixed by the constructor. Derived classes must
''' supply UniqueID and Init, and can fill Catagory and Field through the protected fields.
''' SetStrings stores the array only when it is non-null and non-empty, and returns whether it
''' stored it; otherwise the earlier array is kept. ToString shows the ID and the array's type name,
''' not its contents.
''' </summary>
Friend MustInherit Class Topic
    Private _TopicID As Integer = -1
    Public MustOverride ReadOnly Property UniqueID As String
    Protected Friend MustOverride Function Init(ByVal strings As System.Array) As Boolean
    ReadOnly Property TopicID As Integer
        Get
            Return _TopicID
        End Get
    End Property
    ReadOnly Property Strings As System.Array
        Get
            Return moStrings
        End Get
    End Property
    Private moStrings As System.Array
    Protected Sub New(ByVal topicid As Integer)
        _TopicID = topicid
    End Sub
    Protected Function SetStrings(strings As Array) As Boolean
        Dim lbRet As Boolean = False
        If Not strings Is Nothing AndAlso strings.Length > 0 Then
            moStrings = strings
            lbRet = True
        End If
        Return lbRet
    End Function
    Protected mstrCatagory As String
    ReadOnly Property Catagory As String
        Get
            Return mstrCatagory
        End Get
    End Property
    Protected mstrField As String
    ReadOnly Property Field As String
        Get
            Return mstrField
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Topic TopicID=" & TopicID.ToString & " Strings=" & If(Strings Is Nothing, "Nothing", Strings.ToString)
    End Function

End Class
