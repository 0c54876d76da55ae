Imports Newtonsoft.Json

Namespace T4
''' <summary>
''' Details pertaining to the automatic liquidation of an instrument.
''' </summary>
<Serializable()>
Public Class AutoLiquidateDetails
    Implements IEquatable(Of AutoLiquidateDetails)

    Public Enabled As Boolean

    ''' <summary>
    ''' <c>True</c> to attempt to automatically liquidate positions before the end of the trading day.
    ''' </summary>
    ''' <remarks>The minimum and maximum for autoliquidate time before close should be 
    ''' eCBOD:<auto_liquidate_time_before_close>Value<auto_liquidate_time_before_close></remarks>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
    Public TimeBeforeClose As TimeSpan = TimeSpan.FromMinutes(15)

    ''' <summary>
    ''' The period after which autoliquidates will cease; or <c>TimeSpan.Zero</c> to indicate
    ''' no such hard cutoff (typical).
    ''' </summary>
    ''' <remarks>Some markets (like Turquoise) stop accepting LIMIT orders 5 minutes before close,
    ''' and will reject firm orders more than 20 points from the last traded price if in the last 30 mins of trading.
    ''' 
    ''' As such, we situate the auto liquidate threshold at 30 minutes before close, unless there is a hard cutoff
    ''' in which case we would like to liquidate as much volume as possible before that cutoff.
    ''' 
    ''' Some other markets have no order restrictions, but a large number of autoliquidates may cause a bottleneck.
    ''' Options are likely to be such instruments so we may wish to limit the number of orders at once.
    ''' </remarks>
    Public HardCutoff As TimeSpan

    ''' <summary>
    ''' The period after which we will begin raising system alerts if we have an open position.
    ''' </summary>
    ''' <remarks>Currently this is expressed as 2x the autoliquidate time before close. The intention
    ''' is that we will attempt to autoliquidate positions (and fail, if there are close-out restrictions
    ''' on the product) at TimeBeforeClose, and if we still have a position after TimeBeforeClose x 2, 
    ''' somebody needs to be aware of it. It would be possible to turn this implementation into something
    ''' which actually occurs after this period, adding instrumentation where we find we have failed to close
    ''' out a position.</remarks>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
    Public AlertPeriod As TimeSpan = TimeSpan.FromMinutes(30)

    ''' <summary>
    ''' How many ticks from the last traded price to allow auto liquidates to trade before being outside the price band. 
    ''' 0 will not try to liquidate outside price band, 1+ will try.
    ''' </summary>
    Public TicksBeforePriceLimit As Integer = 0 'Last price is + or - so 1 will have 1 tick above/below the price limit.

    ''' <summary>
    ''' The cost of liquidating one long or short position ("unit") of this instrument
    ''' </summary>
    ''' <remarks>Should only provide one value for the whole exchange - we can provide account values that provide a way to
    ''' differentiate between customer segment.
    ''' I.e. keep the structure for extensibility, but only populate one value for Exchange Charges. Don't break it down into
    ''' components - we cannot provide this level of information yet.</remarks>
    Public PricePerLiquidation As Decimal = 0.0D

    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
    Public MaintMarginMultiplier As Decimal = 1D

    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Include)>
    Public MaxPosition As Int32 = 9999

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies every field. Nothing gives an instance with the default values.
    ''' </summary>
    Public Sub New(poDetails As AutoLiquidateDetails)
        If poDetails IsNot Nothing Then
            Me.Enabled = poDetails.Enabled
            Me.TimeBeforeClose = poDetails.TimeBeforeClose
            Me.HardCutoff = poDetails.HardCutoff
            Me.AlertPeriod = poDetails.AlertPeriod
            Me.TicksBeforePriceLimit = poDetails.TicksBeforePriceLimit
            Me.PricePerLiquidation = poDetails.PricePerLiquidation
            Me.MaintMarginMultiplier = poDetails.MaintMarginMultiplier
            Me.MaxPosition = poDetails.MaxPosition
        End If
    End Sub

    ''' <summary>
    ''' Generates an invariant (culture independent) string encapsulating the values within the supplied <paramref name="poDetails"/>
    ''' </summary>
    ''' <param name="poDetails"></param>
    ''' <returns>A serialized version of the supplied <paramref name="poDetails"/></returns>
    Public Overloads Shared Function ToInvariant(poDetails As AutoLiquidateDetails) As String

        ' Nothing gives "", which FromInvariant turns back into Nothing.
        If poDetails Is Nothing Then
            Return ""
        End If

        ' DefaultValueHandling.Ignore drops members equal to their type's default (False, 0,
        ' TimeSpan.Zero), not the initializers here, except TimeBeforeClose, AlertPeriod,
        ' MaintMarginMultiplier and MaxPosition, which are always written. A new instance gives
        ' {"TimeBeforeClose":"00:15:00","AlertPeriod":"00:30:00","MaintMarginMultiplier":1.0,"MaxPosition":9999}.
        Return JsonConvert.SerializeObject(poDetails, Formatting.None, New JsonSerializerSettings() With {
                                           .DefaultValueHandling = DefaultValueHandling.Ignore})

    End Function

    ''' <summary>
    ''' Parses an AutoLiquidateDetails from the supplied <paramref name="psDetails"/>
    ''' </summary>
    ''' <param name="psDetails"></param>
    ''' <returns></returns>
    Public Overloads Shared Function FromInvariant(psDetails As String) As AutoLiquidateDetails

        If String.IsNullOrWhiteSpace(psDetails) Then
            Return Nothing
        End If

        ' Members missing from the text keep their initializer values, so a TimeBeforeClose,
        ' AlertPeriod, MaintMarginMultiplier or MaxPosition absent from the text reads back as
        ' 15 minutes, 30 minutes, 1 or 9999. Malformed JSON throws.
        Return JsonConvert.DeserializeObject(Of AutoLiquidateDetails)(psDetails)

    End Function

#Region " IEquatable(Of AutoLiquidateDetails) implementations "

    Public Overloads Function Equals(other As AutoLiquidateDetails) As Boolean Implements IEquatable(Of AutoLiquidateDetails).Equals

        ' Compares the JSON text, so instances are equal when all serialized fields match. Nothing
        ' serializes to "" and never equals an instance.
        Return ToInvariant(Me).Equals(ToInvariant(other))

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        If TypeOf obj Is AutoLiquidateDetails Then
            Return Equals(DirectCast(obj, AutoLiquidateDetails))
        Else
            ' Any other type, including Nothing, is never equal.
            Return MyBase.Equals(obj)
        End If

    End Function

#End Region

End Class
End Namespace
