Namespace T4
    ''' <summary>
    ''' Provides attributes and methods to describe Calendar Spread Option (CSO) contracts.
    ''' </summary>
    Public Class CSODetails
        ''' <summary>
        ''' True if the Calendar Spread Option (CSO), otherwise False.
        ''' </summary>
        Public ReadOnly IsCSO As Boolean

        ''' <summary>
        ''' The period mix the delivery months of the CSO, expressed in number of months apart.
        ''' </summary>
        ''' <remarks>
        ''' Value is always zero (0), unless there is a CSO.
        ''' </remarks>
        Public ReadOnly SecondMonthDifference As Integer = 0

        ''' <param name="psContractDescription">Contract description</param>
        Public Sub New(psContractDescription As String)
            IsCSO = psContractDescription.ToUpper().EndsWith(" CSO")
            If IsCSO Then
                Dim sParts() = psContractDescription.Split(" "c)
                Dim sSecondSpreadMonth As String = sParts(sParts.Length - 2).ToUpper()
                If sSecondSpreadMonth = "CONSECUTIVE" Then
                    SecondMonthDifference = 1   ' hack for TY (and ZF and UB), bonds, Feb/03 to Feb Mar/03
                    Exit Sub
                End If
                If sSecondSpreadMonth.Contains("-") Then
                    Dim sSpreadMonths() = sSecondSpreadMonth.Split("-"c)
                    If sSpreadMonths.Length = 2 Then
                        Dim nBaseMonth As Integer = MarketUtil.MonthNameToInt(sSpreadMonths(0))
                        Dim nReferenceMonth As Integer = MarketUtil.MonthNameToInt(sSpreadMonths(1))
                        If nReferenceMonth > nBaseMonth Then
                            SecondMonthDifference = nReferenceMonth - nBaseMonth
                            Exit Sub
                        ElseIf nReferenceMonth < nBaseMonth Then
                            SecondMonthDifference = (12 - nBaseMonth) + nReferenceMonth
                            Exit Sub
                        Else
                            SecondMonthDifference = 12
                            Exit Sub
                        End If
                    End If
                End If
                If sSecondSpreadMonth.EndsWith("M") Then
                    ' distance in month(s), ex "3M"
                    Dim nMonths As Integer = 0
                    Integer.TryParse(sSecondSpreadMonth.Substring(0, sSecondSpreadMonth.Length - 1), nMonths)
                    SecondMonthDifference = nMonths
                    Exit Sub
                ElseIf sSecondSpreadMonth.EndsWith("Y") Then
                    Dim nYears As Integer = 0
                    Integer.TryParse(sSecondSpreadMonth.Substring(0, sSecondSpreadMonth.Length - 1), nYears)
                    SecondMonthDifference = (nYears * 12)
                    Exit Sub
                ElseIf sSecondSpreadMonth.EndsWith("ST") OrElse sSecondSpreadMonth.EndsWith("ND") OrElse sSecondSpreadMonth.EndsWith("RD") OrElse sSecondSpreadMonth.EndsWith("TH") Then
                    Dim nQuarters As Integer = 0
                    Integer.TryParse(sSecondSpreadMonth.Substring(0, sSecondSpreadMonth.Length - 2), nQuarters)
                    SecondMonthDifference = (nQuarters * 3)
                    Exit Sub
                End If
                Trace.WriteLine(String.Format("CSODetails::New {0} Unable to parse", psContractDescription), "Error")
            End If
        End Sub

    End Class

End Namespace
