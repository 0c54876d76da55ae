' Holds fifteen decimal risk settings and converts them to and from a compact text form of
' semicolon-separated, single-letter key=value pairs. The string constructor hands the text to
' ParseDetails, which overwrites only the fields whose keys appear. BuildString goes the other
' way: it asks BuildKeyPair to emit a pair only for fields that differ from their default. The
' DEF_ constants feed both the field initialisers and BuildString, so a field left at its default
' round-trips as absent.
Imports System.Text

Namespace T4

  Public Class RiskDetails

#Region "Variables"

    ''' <summary>
    ''' These defaults are also what BuildString compares against. Changing one changes both the
    ''' starting value and which fields get written out.
    ''' </summary>
    Private Const DEF_ComparisonRiskNumber As Decimal = 0
    Private Const DEF_ComparisonPCChangeVolatility As Decimal = 0.2D
    Private Const DEF_ComparisonPCChangeUnderlying As Decimal = 0.1D
    Private Const DEF_ComparisonWarningLevel As Decimal = 0.8D
    Private Const DEF_MaxDailyTheoLoss As Decimal = 0
    Private Const DEF_MaxDailyTheoLossPCWarning As Decimal = 0.8D
    Private Const DEF_GreekDelta As Decimal = 0
    Private Const DEF_GreekDeltaWarning As Decimal = 0.8D
    Private Const DEF_GreekVega As Decimal = 0
    Private Const DEF_GreekVegaWarning As Decimal = 0.8D
    Private Const DEF_GreekGamma As Decimal = 0
    Private Const DEF_GreekGammaWarning As Decimal = 0.8D
    Private Const DEF_GreekTheta As Decimal = 0
    Private Const DEF_GreekThetaWarning As Decimal = 0.8D
    Private Const DEF_ComparisonNetLiqBalPCRiskNumber As Decimal = 0

#End Region

#Region "Public Variables"

    ''' <summary>
    ''' Keys A to O map to these fields in declaration order, in both ParseDetails and BuildString.
    ''' A new field needs a constant, a Case and a BuildKeyPair call, all using the same letter.
    ''' </summary>
    Public ComparisonRiskNumber As Decimal = DEF_ComparisonRiskNumber
    Public ComparisonPCChangeVolatility As Decimal = DEF_ComparisonPCChangeVolatility
    Public ComparisonPCChangeUnderlying As Decimal = DEF_ComparisonPCChangeUnderlying
    Public ComparisonWarningLevel As Decimal = DEF_ComparisonWarningLevel
    Public MaxDailyTheoLoss As Decimal = DEF_MaxDailyTheoLoss
    Public MaxDailyTheoLossPCWarning As Decimal = DEF_MaxDailyTheoLossPCWarning
    Public GreekDelta As Decimal = DEF_GreekDelta
    Public GreekDeltaWarning As Decimal = DEF_GreekDeltaWarning
    Public GreekVega As Decimal = DEF_GreekVega
    Public GreekVegaWarning As Decimal = DEF_GreekVegaWarning
    Public GreekGamma As Decimal = DEF_GreekGamma
    Public GreekGammaWarning As Decimal = DEF_GreekGammaWarning
    Public GreekTheta As Decimal = DEF_GreekTheta
    Public GreekThetaWarning As Decimal = DEF_GreekThetaWarning
    Public ComparisonNetLiqBalPCRiskNumber As Decimal = DEF_ComparisonNetLiqBalPCRiskNumber

#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Starts from the field defaults, then overrides them with whatever pairs the string holds.
    ''' Null or blank input leaves every field at its default.
    ''' </summary>
    Public Sub New(ByVal riskdetails As String)
      MyBase.New()
      ParseDetails(riskdetails)
    End Sub

#End Region

#Region "Parse"
    Private Sub ParseDetails(ByVal riskdetails As String)

      Try
        If Not String.IsNullOrWhiteSpace(riskdetails) Then
          ' Example: "A=1.5;g=-2;;X=3" splits into four parts. The empty part is skipped, "g"
          ' matches G after upper-casing, and X matches no case and is dropped.
          Dim details() = Split(riskdetails, ";")
          For Each detailString In details
            If Not String.IsNullOrWhiteSpace(detailString) Then
              Dim keyValue() = Split(detailString, "=")
              ' A part with no '=' or with more than one, such as "A=1=2", does not split into
              ' exactly two pieces and is ignored.
              If keyValue.Length = 2 Then
                Select Case keyValue(0).ToUpper
                  Case "A"
                    ' Invariant format makes '.' the decimal separator on any machine culture, and
                    ' NumberStyles.Any also accepts signs, thousands separators and exponents. If
                    ' a value does not parse, TryParse writes 0 into the field. A repeated key
                    ' overwrites the earlier one, so the last occurrence wins.
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ComparisonRiskNumber)
                  Case "B"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ComparisonPCChangeVolatility)
                  Case "C"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ComparisonPCChangeUnderlying)
                  Case "D"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ComparisonWarningLevel)
                  Case "E"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, MaxDailyTheoLoss)
                  Case "F"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, MaxDailyTheoLossPCWarning)
                  Case "G"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekDelta)
                  Case "H"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekDeltaWarning)
                  Case "I"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekVega)
                  Case "J"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekVegaWarning)
                  Case "K"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekGamma)
                  Case "L"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekGammaWarning)
                  Case "M"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekTheta)
                  Case "N"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, GreekThetaWarning)
                  Case "O"
                    Decimal.TryParse(keyValue(1), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, ComparisonNetLiqBalPCRiskNumber)
                End Select
              End If
            End If
          Next
        End If
      Catch ex As Exception
        ' Any exception is written to Trace under the "Error" category and swallowed. Fields
        ' already set from earlier pairs keep their new values.
        Trace.WriteLine(String.Format("RiskDetails::ParseRiskDetails Parse Error: {0}", ex.ToString), "Error")
      End Try
    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' Produces the text ParseDetails reads, in key order A to O, with a ';' after each pair.
    ''' Example: GreekDelta = 5 with everything else at default gives "G=5;", and a fully default
    ''' object gives an empty string.
    ''' </summary>
    Public Function BuildString() As String
      Dim builder As New StringBuilder
      builder.Append(Me.BuildKeyPair("A", Me.ComparisonRiskNumber, DEF_ComparisonRiskNumber))
      builder.Append(Me.BuildKeyPair("B", Me.ComparisonPCChangeVolatility, DEF_ComparisonPCChangeVolatility))
      builder.Append(Me.BuildKeyPair("C", Me.ComparisonPCChangeUnderlying, DEF_ComparisonPCChangeUnderlying))
      builder.Append(Me.BuildKeyPair("D", Me.ComparisonWarningLevel, DEF_ComparisonWarningLevel))
      builder.Append(Me.BuildKeyPair("E", Me.MaxDailyTheoLoss, DEF_MaxDailyTheoLoss))
      builder.Append(Me.BuildKeyPair("F", Me.MaxDailyTheoLossPCWarning, DEF_MaxDailyTheoLossPCWarning))
      builder.Append(Me.BuildKeyPair("G", Me.GreekDelta, DEF_GreekDelta))
      builder.Append(Me.BuildKeyPair("H", Me.GreekDeltaWarning, DEF_GreekDeltaWarning))
      builder.Append(Me.BuildKeyPair("I", Me.GreekVega, DEF_GreekVega))
      builder.Append(Me.BuildKeyPair("J", Me.GreekVegaWarning, DEF_GreekVegaWarning))
      builder.Append(Me.BuildKeyPair("K", Me.GreekGamma, DEF_GreekGamma))
      builder.Append(Me.BuildKeyPair("L", Me.GreekGammaWarning, DEF_GreekGammaWarning))
      builder.Append(Me.BuildKeyPair("M", Me.GreekTheta, DEF_GreekTheta))
      builder.Append(Me.BuildKeyPair("N", Me.GreekThetaWarning, DEF_GreekThetaWarning))
      builder.Append(Me.BuildKeyPair("O", Me.ComparisonNetLiqBalPCRiskNumber, DEF_ComparisonNetLiqBalPCRiskNumber))

      Return builder.ToString

    End Function

    ''' <summary>
    ''' Decimal equality ignores scale, so 0.20 equals the default 0.2 and is omitted. A written
    ''' value keeps its scale: 1.50 formats as "1.50". Invariant culture keeps '.' as the separator
    ''' so the output matches the parser.
    ''' </summary>
    Private Function BuildKeyPair(ByVal psKey As String, ByVal pdecValue As Decimal, ByVal pdecDefault As Decimal) As String
      If pdecValue = pdecDefault Then
        Return ""
      Else
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}={1};", psKey, pdecValue)
      End If
    End Function

#End Region

  End Class

End Namespace
