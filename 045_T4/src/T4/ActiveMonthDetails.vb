Imports Newtonsoft.Json

Namespace T4
''' <summary>
''' Details for an ActiveMonthIntroduction date.
''' </summary>
<Serializable()>
Public Class ActiveMonthDetails
    Implements IEquatable(Of ActiveMonthDetails)

    Public Class Expiry
        Public ExpiryDate As Int32
        Public Activation As Date
        Public Liquidation As Date

        Public Sub New()

        End Sub

        ''' <summary>
        ''' poExpiry must not be Nothing.
        ''' </summary>
        Public Sub New(poExpiry As Expiry)

            Me.ExpiryDate = poExpiry.ExpiryDate
            Me.Activation = poExpiry.Activation
            Me.Liquidation = poExpiry.Liquidation

        End Sub

    End Class

    ''' <summary>
    ''' Determines whether customers will be permitted to trade this instrument
    ''' </summary>
    ''' <remarks>As the introduction of new contracts is handled in a relatively ad-hoc way on many exchanges, </remarks>
    Public Enabled As Boolean = False

    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
    Public AlertTradeDays As Int32 = 5

    Public IsEventContract As Boolean = False

    Public Expiries As New List(Of Expiry)

    Public Sub New()
    End Sub

    Public Sub New(poDetails As ActiveMonthDetails)
        If poDetails IsNot Nothing Then
            Me.Enabled = poDetails.Enabled
            Me.AlertTradeDays = poDetails.AlertTradeDays
            Me.IsEventContract = poDetails.IsEventContract

            ' Each Expiry is copied, so later edits to either instance's expiries do not reach the
            ' other. A Nothing entry in the source list throws.
            For Each lExpiry As Expiry In poDetails.Expiries
                Me.Expiries.Add(New Expiry(lExpiry))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Generates an invariant (culture independent) string encapsulating the values within the supplied <paramref name="poDetails"/>
    ''' </summary>
    ''' <param name="poDetails"></param>
    ''' <returns>A serialized version of the supplied <paramref name="poDetails"/></returns>
    Public Overloads Shared Function ToInvariant(poDetails As ActiveMonthDetails) As String

        If poDetails Is Nothing Then
            Return ""
        End If

        ' An empty list is not a type default, so Expiries is always written. A new instance gives
        ' {"AlertTradeDays":5,"Expiries":[]}.
        Return JsonConvert.SerializeObject(poDetails, Formatting.None, New JsonSerializerSettings() With {
                                           .DefaultValueHandling = DefaultValueHandling.Ignore})

    End Function

    ''' <summary>
    ''' Parses an ActiveMonthDetails from the supplied <paramref name="psDetails"/>
    ''' </summary>
    ''' <param name="psDetails"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FromInvariant(psDetails As String) As ActiveMonthDetails

        If String.IsNullOrWhiteSpace(psDetails) Then
            Return Nothing
        End If

        Return JsonConvert.DeserializeObject(Of ActiveMonthDetails)(psDetails)

    End Function

#Region " IEquatable(Of ActiveMonthDetails) implementations "

    Public Overloads Function Equals(other As ActiveMonthDetails) As Boolean Implements IEquatable(Of ActiveMonthDetails).Equals

        ' Compares the JSON text, so the same expiries in a different order are not equal.
        Return ToInvariant(Me).Equals(ToInvariant(other))

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        If TypeOf obj Is ActiveMonthDetails Then
            Return Equals(DirectCast(obj, ActiveMonthDetails))
        Else
            ' Any other type, including Nothing, is never equal.
            Return MyBase.Equals(obj)
        End If

    End Function

#End Region

End Class
End Namespace
