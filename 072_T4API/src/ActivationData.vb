''' <summary>
''' Hold settings about activation of order, cancel, activate cancel
''' </summary>
<Serializable>
Public Class ActivationData
    Implements Runtime.Serialization.ISerializable

    Public SubmitTime As DateTime
    Public SubmitDelay As TimeSpan
    Public CancelTime As DateTime
    Public CancelDelay As TimeSpan
    Public ActCancelTime As DateTime
    Public ActCancelDelay As TimeSpan
    Public Mode As MarketMode
    Public Price As Decimal?
    Public Volume As Integer
    Public BidOffer As BidOffer
    Public Implied As Boolean
    Public QueueSubmit As Boolean

    ''' <summary>
    ''' Gives JSON deserialization a constructor that leaves every field at its default.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        Return ToInvariant(Me)
    End Function

    ''' <summary>
    ''' Nothing yields an empty string. Otherwise it produces compact JSON that omits fields still
    ''' at their default, so a Volume of 0 or an Implied of False does not appear. A failure is
    ''' traced and rethrown.
    ''' </summary>
    Friend Shared Function ToInvariant(ByVal poDetails As ActivationData) As String
        If (poDetails Is Nothing) Then Return ""

        Try

            Return Newtonsoft.Json.JsonConvert.SerializeObject(poDetails, Newtonsoft.Json.Formatting.None, New Newtonsoft.Json.JsonSerializerSettings() With {.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore})

        Catch oEx As Exception

            Tracing.ErrorTrace("Activation::FromInvariant Error parsing JSON. Please ensure Newtonsoft.JSON.dll is present: {0}", oEx.ToString)

            Throw oEx

        End Try

    End Function

    Friend Shared Function FromInvariant(ByVal psDetails As String) As ActivationData

        ' Blank or whitespace input returns Nothing, matching the empty string ToInvariant
        ' produces for Nothing.
        If (String.IsNullOrWhiteSpace(psDetails)) Then Return Nothing

        Try

            Dim oResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ActivationData)(psDetails)

            ' A JSON "null" literal deserializes to Nothing.
            If (oResult Is Nothing) Then Return Nothing

            Return oResult

        Catch oEx As Exception

            Tracing.ErrorTrace("Activation::FromInvariant Error parsing JSON. Please ensure Newtonsoft.JSON.dll is present: {0}", oEx.ToString)

            ' Unlike ToInvariant, a parse failure returns Nothing instead of throwing.
            Return Nothing
        End Try
    End Function

    ' ctor used for deserialization
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)

        ' Entries are matched by the short names GetObjectData writes. Unknown names are ignored,
        ' and a field with no entry keeps its default.
        For Each loMember As Runtime.Serialization.SerializationEntry In info

            Select Case loMember.Name

                Case "Mode" : Mode = CType(Convert.ToInt32(loMember.Value), MarketMode)

                ' Times and delays travel as tick counts; a 5-second delay is stored as 50,000,000
                ' ticks and rebuilt with New TimeSpan.
                Case "SubTm" : SubmitTime = New Date(Convert.ToInt64(loMember.Value))
                Case "ActCnclTm" : ActCancelTime = New Date(Convert.ToInt64(loMember.Value))
                Case "CnclTm" : CancelTime = New Date(Convert.ToInt64(loMember.Value))
                ' The price is stored as an invariant-culture string, so the decimal separator
                ' does not depend on the current culture.
                Case "Prc" : Price = T4.Price.FromInvariant(Convert.ToString(loMember.Value))
                Case "SubtDl" : SubmitDelay = New TimeSpan(Convert.ToInt64(loMember.Value))
                Case "CnclDl" : CancelDelay = New TimeSpan(Convert.ToInt64(loMember.Value))
                Case "ActCnclDl" : ActCancelDelay = New TimeSpan(Convert.ToInt64(loMember.Value))
                Case "QueSub" : QueueSubmit = Convert.ToBoolean(loMember.Value)
                Case "Vol" : Volume = Convert.ToInt32(loMember.Value)
                Case "BidOff" : BidOffer = CType(Convert.ToInt32(loMember.Value), BidOffer)
                Case "Imp" : Implied = Convert.ToBoolean(loMember.Value)

            End Select

        Next

    End Sub

    Public Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData

        ' Only values that differ from the default are written, so a fresh instance adds no
        ' entries at all.
        If (Me.Mode <> MarketMode.None) Then
            info.AddValue("Mode", CInt(Me.Mode))
        End If
        ' A default DateTime has zero ticks and is skipped; reading it back leaves the field at
        ' that same default.
        If (Me.SubmitTime.Ticks > 0) Then
            info.AddValue("SubTm", Me.SubmitTime.Ticks)
        End If
        If (Me.ActCancelTime.Ticks > 0) Then
            info.AddValue("ActCnclTm", Me.ActCancelTime.Ticks)
        End If
        If (Me.CancelTime.Ticks > 0) Then
            info.AddValue("CnclTm", Me.CancelTime.Ticks)
        End If
        If (Me.Price.HasValue) Then
            info.AddValue("Prc", Me.Price.Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        If (Me.SubmitDelay.Ticks > 0) Then
            info.AddValue("SubtDl", Me.SubmitDelay.Ticks)
        End If
        If (Me.CancelDelay.Ticks > 0) Then
            info.AddValue("CnclDl", Me.CancelDelay.Ticks)
        End If
        If (Me.ActCancelDelay.Ticks > 0) Then
            info.AddValue("ActCnclDl", Me.ActCancelDelay.Ticks)
        End If
        If (Me.QueueSubmit) Then
            info.AddValue("QueSub", Me.QueueSubmit)
        End If
        If (Me.Volume > 0) Then
            info.AddValue("Vol", Me.Volume)
        End If
        If (Me.BidOffer <> BidOffer.None) Then
            info.AddValue("BidOff", CInt(Me.BidOffer))
        End If
        If (Me.Implied) Then
            ' In Visual Basic CInt(True) is -1, so "Imp" is stored as -1, and
            ' Convert.ToBoolean(-1) reads it back as True.
            info.AddValue("Imp", CInt(Me.Implied))
        End If
    End Sub

End Class
