' Extracts a strike price from an option contract's detail string: the text before the first
' semicolon is kept for display and parsed as an invariant-culture double. The constructor calls
' GetStrikePrice, which itself calls GetStrikePriceDisplay. It then calls GetStrikePriceDisplay a
' second time, but only when the numeric parse succeeded. An instance is non-empty only when a
' number was found; other contract types and unparsable text leave StrikePrice without a value and
' IsEmpty True.
Imports System.Globalization

Namespace T4
    '******************************************************************
    Public Class MarketStrikeDetails

        Private mdStrikePrice As Nullable(Of Double)
        Private msStrikePriceDisplay As String
        ''' <summary>
        ''' Starts True, so both the parameterless constructor and a failed parse produce an empty
        ''' instance.
        ''' </summary>
        Private mblnIsEmpty As Boolean = True

        Public Sub New()
            mblnIsEmpty = True
        End Sub

        Public Sub New(ByVal contracttype As ContractType, ByVal details As String)
            MyBase.New()
            ' For example, OptionCall with details "105.5;abc" gives 105.5, while a non-option
            ' contract type gives no value.
            mdStrikePrice = GetStrikePrice(contracttype, details)
            If (mdStrikePrice.HasValue = True) Then
                ' Display text is stored only after a successful numeric parse, so an unparsable
                ' first field leaves it Nothing.
                msStrikePriceDisplay = GetStrikePriceDisplay(contracttype, details)
            End If
            If (mdStrikePrice.HasValue = True) Then
                mblnIsEmpty = False
            End If
        End Sub

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return (Me.mblnIsEmpty = True)
            End Get
        End Property

        <Obsolete("Use Market.StrikeTicks.DisplayStrikePrice instead")>
        Public ReadOnly Property StrikePriceDisplay() As String
            Get
                Return Me.msStrikePriceDisplay
            End Get
        End Property

        Public ReadOnly Property StrikePrice() As Nullable(Of Double)
            Get
                Return mdStrikePrice
            End Get
        End Property

        Private Function GetStrikePriceDisplay(ByVal contracttype As ContractType, ByVal details As String) As String
            Dim sStrikePriceDisplay As String = Nothing
            Try
                ' Only the three option contract types yield text; any other type returns Nothing.
                If contracttype = ContractType.OptionCall OrElse contracttype = ContractType.OptionPut OrElse contracttype = ContractType.Option Then
                    Dim cols() As String
                    cols = Split(details, ";")

                    ' Only the first semicolon-separated field is used; later fields are ignored.
                    If cols.Length > 0 Then
                        sStrikePriceDisplay = cols(0)
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return sStrikePriceDisplay
        End Function

        Private Function GetStrikePrice(ByVal contracttype As ContractType, ByVal details As String) As Nullable(Of Double)
            Try
                Dim sStrikePrice As String = GetStrikePriceDisplay(contracttype, details)
                Dim dStrikePrice As Double = 0.0
                ' NumberStyles.Any also accepts signs, thousands separators and exponents, and the
                ' invariant culture fixes "." as the decimal point on every machine.
                If (Double.TryParse(sStrikePrice, NumberStyles.Any, NumberFormatInfo.InvariantInfo, dStrikePrice) = True) Then
                    Return dStrikePrice
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            ' Returning Nothing from a Nullable(Of Double) function gives a nullable without a
            ' value, not zero.
            Return Nothing
        End Function
    End Class

End Namespace
