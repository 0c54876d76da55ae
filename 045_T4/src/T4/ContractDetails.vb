Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace T4
    Public Class ContractDetails
        <DefaultValue(False)>
        Public Property IsEventBased As Boolean = False
        Public Property EventBasedWinnerFee As Double = 0
        Public Property EventBasedLoserFee As Double = 0

        <DefaultValue(4)>
        Public PriceDisplayMode As PriceDisplayMode = PriceDisplayMode.PriceFormatAndDecimal

        <DefaultValue(CType(Nothing, Object))>
        Public Property Strike As New ContractStrikeDetails

        Public Function ShouldSerializeStrike() As Boolean
            Dim oSettings As New JsonSerializerSettings()
            oSettings.Formatting = Formatting.None
            oSettings.NullValueHandling = NullValueHandling.Ignore
            oSettings.DefaultValueHandling = DefaultValueHandling.Ignore
            oSettings.ContractResolver = New Serialization.CamelCasePropertyNamesContractResolver()
            Return Not JsonConvert.SerializeObject(Strike, oSettings).Equals("{}")
        End Function
    End Class

#If False Then ' duplicate: one copy of this type is built
    ''' <summary>
    ''' Strike Details used by both the service and client layers.
    ''' </summary>
    ''' <remarks>
    ''' This was originally created to support the first use case, which was to specify the
    ''' model type, risk-free rate, cost-of-carry, and days-to-expiry count used to generate
    ''' the theoretical prices uploaded with the EOD files.  The names of each element more
    ''' specifically reflect that intention, so it is preferred to call it a parameter
    ''' object instead of strike details, however, this was the first available
    ''' service-allowed place to put additional attributes.
    ''' </remarks>
    Public Class ContractStrikeDetails
        ''' <summary>
        ''' Underlying contract expiry months to skip in the option series.
        ''' </summary>
        <DefaultValue("")>
        Public Property SkipUnderlyingMonths As New HashSet(Of Integer)

        Public Function ShouldSerializeSkipUnderlyingMonths() As Boolean
            Return (SkipUnderlyingMonths.Count > 0)
        End Function

        ''' <summary>
        ''' Multiplier to apply to numeric value
        ''' </summary>
        <DefaultValue(1.0)>
        Public Property StrikeMultiplier As Double = 1

        <DefaultValue(4)>
        Public StrikePriceDisplayMode As PriceDisplayMode = PriceDisplayMode.PriceFormatAndDecimal

        ''' <summary>
        ''' Strike conversion mechanisms used to convert from the display value to the internal value.
        ''' </summary>
        <DefaultValue(-1)>
        Public Property StrikeConversionMethod As StrikeConversionMethod = StrikeConversionMethod.NoConversion

        ''' <summary>
        ''' For monthly expiring options on short dated futures contracts, an expiring month that corresponds to an underlying
        ''' is useful to have.  In the case, the Short Dated Underlying Expiry Month is pointed to as the expiring underlying file.
        ''' </summary>
        ''' <remarks>
        ''' For example, if the Jan112.dat contract is short-dated and we desire that the Jan12 option use it as an underlying, then set
        ''' this field 1 for the Jan12 option contract details.
        ''' </remarks>
        <DefaultValue(CType(Nothing, Object))>
        Public Property ShortDatedUnderlyingExpiryMonth As Integer? = Nothing

        ''' <summary>
        ''' The month when the new underlying file is used.  When provided, obviates the need for cutover date in the
        ''' underlying's delivery entry.
        ''' </summary>
        <DefaultValue(CType(Nothing, Object))>
        Public Property ShortDatedUnderlyingCutoverMonth As Integer? = Nothing

        ''' <summary>
        ''' The value which specifies the distance between the option expiry month and the underlying expiry month.
        ''' </summary>
        <DefaultValue(CType(Nothing, Object))>
        Public Property UnderlyingMonthOffset As Integer? = Nothing

        ''' <summary>
        ''' Reference contract to use in place of the underlying for setting values and more.
        ''' </summary>
        <DefaultValue("")>
        Public Property ReferenceExchangeID As String = ""

        ''' <summary>
        ''' The ID of the contract to be used as a reference.
        ''' </summary>
        <DefaultValue("")>
        Public Property ReferenceContractID As String = ""

        ''' <summary>
        ''' The ratio to be applied to the given reference.
        ''' </summary>
        <DefaultValue(1.0)>
        Public Property ReferenceRatio As Double = 1

        ''' <summary>
        ''' Set to True for Options to use Today's close as the Reference close in their calc
        ''' </summary>
        <DefaultValue(False)>
        Public Property UnderlyingUseLTD As Boolean = False

        ''' <summary>
        ''' Days to bring out on cutoffs
        ''' </summary>
        <DefaultValue(0)>
        Public Property UnderlyingAddDaysToCutOff As Integer = 0

        ''' <summary>
        ''' DO NOT USE
        ''' </summary>
        ''' <remarks>
        ''' It appears deprecated and unused from ltd_contract_option.basiscash.
        ''' </remarks>
        <DefaultValue(0.0)>
        Public Property BasisCash As Double = 0

        ''' <summary>
        ''' The model type to be used for theoretical computations.
        ''' </summary>
        <DefaultValue(5)>
        Public Property ModelType As ModelType = ModelType.WhaleyQuadratic

        ''' <summary>
        ''' The risk-free rate to be used for theoretical computations, expressed as a decimal
        ''' between 0 and 1.
        ''' </summary>
        <DefaultValue(0.01)>
        Public Property RiskFreeRate As Double = 0.01

        ''' <summary>
        ''' Identifies whether the risk-free rate is continuous or yearly.
        ''' </summary>
        <DefaultValue(1)>
        Public Property RiskFreeRateType As ModelRateType = ModelRateType.Continuous

        ''' <summary>
        ''' The cost-of-carry to be used for theoretical computations, expressed as a decimal
        ''' between 0 and 1.
        ''' </summary>
        <DefaultValue(0.0)>
        Public Property CostOfCarry As Double = 0

        ''' <summary>
        ''' Identifies whether the cost-of-carry is continuous or yearly.
        ''' </summary>
        <DefaultValue(1)>
        Public Property CostOfCarryType As ModelRateType = ModelRateType.Continuous

        ''' <summary>
        ''' The day-count methodology used to compute time remaining to expiration.
        ''' </summary>
        <DefaultValue(0)>
        Public Property DaysToExpiryCalcType As DaysToExpiryCalculationType = DaysToExpiryCalculationType.Calendar
    End Class
#End If
End Namespace
