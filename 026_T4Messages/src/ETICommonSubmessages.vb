' Plain data holders for ETI sub-records, compiled only when DISABLE_SUBMESSAGES is not defined.
' Every field is nullable or a reference and starts as Nothing, so an unset value stays distinct
' from zero.
#If Not DISABLE_SUBMESSAGES Then

''' <summary>
''' Marked not CLS-compliant because public fields such as this UInteger use unsigned types.
''' </summary>
<CLSCompliant(False)>
Public Class ETIAffectedOrder
   Public AffectedOrderRequestID As UInteger? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETIFill
   Public FillPx As Double? = Nothing
   Public FillQty As Double? = Nothing
   Public FillMatchID As UInteger? = Nothing
   Public FillExecID As Int32? = Nothing
   Public FillLiquidityInd As Byte? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETIInstrumentLeg
   Public LegSecurityID As Int64? = Nothing
   Public LegPrice As Double? = Nothing
   Public LegSymbol As Int32? = Nothing
   Public LegRatioQty As UInteger? = Nothing
   ''' <summary>
   ''' LegSide and LegSecurityType hold raw Byte codes whose meanings are not defined in these
   ''' classes.
   ''' </summary>
   Public LegSide As Byte? = Nothing
   Public LegSecurityType As Byte? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETIInstrumentLegExec
   Public LegSecurityID As Int64? = Nothing
   Public LegLastPx As Double? = Nothing
   Public LegLastQty As Double? = Nothing
   Public LegExecID As Int32? = Nothing
   Public LegSide As Byte? = Nothing
   Public NoFillsIndex As Byte? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETILegOrd
   Public LegAccount As String = Nothing
   Public LegPositionEffect As Char? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETINotAffectedOrder
   Public NotAffectedOrderID As ULong? = Nothing
   Public NotAffOrigClOrdID As ULong? = Nothing
End Class

<CLSCompliant(False)>
Public Class ETIOrderEvent
   Public OrderEventPx As Double? = Nothing
   Public OrderEventQty As Double? = Nothing
   Public OrderEventMatchID As UInteger? = Nothing
   Public OrderEventReason As Byte? = Nothing
End Class

#End If
