Imports Newtonsoft.Json

Namespace T4
''' <summary>
''' Details pertaining to the allowed range for Websocket trades.
''' </summary>
<Serializable()>
Public Class AlgoIdentifierDetails
    Implements IEquatable(Of AlgoIdentifierDetails)

    Public EurexStartID As Int64 = 0
    Public ICEStartID As Int64 = 0
    Public EuronextStartID As Int64 = 0

    Public Sub New()
    End Sub

    ''' <summary>
    ''' poDetails must not be Nothing.
    ''' </summary>
    Public Sub New(poDetails As AlgoIdentifierDetails)

        Me.EurexStartID = poDetails.EurexStartID
        Me.ICEStartID = poDetails.ICEStartID
        Me.EuronextStartID = poDetails.EuronextStartID

    End Sub

    ''' <summary>
    ''' Generates an invariant (culture independent) string encapsulating the values within the supplied <paramref name="poDetails"/>
    ''' </summary>
    ''' <param name="poDetails"></param>
    ''' <returns>A serialized version of the supplied <paramref name="poDetails"/></returns>
    Public Overloads Shared Function ToInvariant(poDetails As AlgoIdentifierDetails) As String

        If poDetails Is Nothing Then
            Return ""
        End If

        ' A start ID of 0 is omitted, so a new instance gives "{}". Reading "{}" back yields all
        ' three IDs as 0.
        Return JsonConvert.SerializeObject(poDetails, Formatting.None, New JsonSerializerSettings() With {
                                           .DefaultValueHandling = DefaultValueHandling.Ignore})

    End Function

    ''' <summary>
    ''' Parses an AlgoIdentifierDetails from the supplied <paramref name="psDetails"/>
    ''' </summary>
    ''' <param name="psDetails"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FromInvariant(psDetails As String) As AlgoIdentifierDetails

        If String.IsNullOrWhiteSpace(psDetails) Then
            Return Nothing
        End If

        ' Null or whitespace text gives Nothing rather than an instance. Malformed JSON throws.
        Return JsonConvert.DeserializeObject(Of AlgoIdentifierDetails)(psDetails)

    End Function

#Region " IEquatable(Of AlgoIdentifierDetails) implementations "

    Public Overloads Function Equals(other As AlgoIdentifierDetails) As Boolean Implements IEquatable(Of AlgoIdentifierDetails).Equals

        ' Equal when every start ID matches, since both sides serialize their fields in the same
        ' order. Nothing never equals an instance.
        Return ToInvariant(Me).Equals(ToInvariant(other))

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        If TypeOf obj Is AlgoIdentifierDetails Then
            Return Equals(DirectCast(obj, AlgoIdentifierDetails))
        Else
            ' Any other type, including Nothing, is never equal.
            Return MyBase.Equals(obj)
        End If

    End Function

#End Region

End Class
End Namespace
