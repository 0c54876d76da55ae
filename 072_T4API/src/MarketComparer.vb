' Orders Market objects for sorting by expiry date, then by Details (numerically when both parse
' as numbers, otherwise as text), then by contract type, then by strategy type. Markets with equal
' strategy types are compared leg by leg on each leg market's expiry and details, and then by leg
' count. A Nothing market sorts before any non-Nothing one.
Imports System.Globalization

Friend Class MarketComparer
    Implements IComparer(Of Market)

    Public Function Compare(ByVal x As Market, ByVal y As Market) As Integer Implements System.Collections.Generic.IComparer(Of Market).Compare
        Dim retVal As Integer = 0

        If (x Is y) Then
            retVal = 0
        ElseIf x Is Nothing Then
            retVal = -1
        ElseIf y Is Nothing Then
            retVal = 1
        Else
            retVal = x.ExpiryDate.CompareTo(y.ExpiryDate)

            If (retVal = 0) Then

                ' A newly constructed NumberFormatInfo is culture-invariant, so "." is the decimal
                ' separator whatever the thread culture is.
                Dim nfi As New NumberFormatInfo()
                Dim nx, ny As Double
                ' Numeric comparison puts "9.5" before "10", where text comparison would put "10"
                ' first.
                If Double.TryParse(x.Details, NumberStyles.Any, CType(nfi, IFormatProvider), nx) AndAlso Double.TryParse(y.Details, NumberStyles.Any, CType(nfi, IFormatProvider), ny) Then
                    retVal = nx.CompareTo(ny)
                Else
                    retVal = x.Details.CompareTo(y.Details)
                End If

                If (retVal = 0) Then

                    retVal = x.ContractType.CompareTo(y.ContractType)

                    If (retVal = 0) Then

                        If (x.StrategyType = y.StrategyType) Then   'Not comparing strategy type results in multileg orders gets lost

                            ' Only the legs both markets share are compared; for 2 legs against 3,
                            ' count is 1 and i runs from 0 to 1.
                            Dim count As Integer = Math.Min(x.Legs.Count, y.Legs.Count) - 1

                            For i As Integer = 0 To count
                                ' A pair where either leg is Nothing is skipped, and retVal stays
                                ' 0 because any earlier difference would already have ended the
                                ' loop.
                                If (Not x.Legs(i) Is Nothing AndAlso Not y.Legs(i) Is Nothing) Then

                                    Dim xex As Integer = x.Legs(i).Market.ExpiryDate
                                    Dim yex As Integer = y.Legs(i).Market.ExpiryDate
                                    retVal = xex.CompareTo(yex)

                                    If (retVal = 0) Then

                                        Dim xnx, yny As Double
                                        If Double.TryParse(x.Legs(i).Market.Details, NumberStyles.Any, CType(nfi, IFormatProvider), xnx) AndAlso _
                                           Double.TryParse(y.Legs(i).Market.Details, NumberStyles.Any, CType(nfi, IFormatProvider), yny) Then
                                            retVal = xnx.CompareTo(yny)
                                        Else
                                            retVal = x.Legs(i).Market.Details.CompareTo(y.Legs(i).Market.Details)
                                        End If
                                    End If
                                End If

                                If (retVal <> 0) Then    'Found a market with different details
                                    Exit For
                                End If
                            Next

                            If (retVal = 0) Then
                                ' When all shared legs match, the market with fewer legs sorts
                                ' first.
                                retVal = x.Legs.Count.CompareTo(y.Legs.Count)
                            End If
                        Else
                            retVal = x.StrategyType.CompareTo(y.StrategyType)
                        End If
                    End If
                End If
            End If
        End If
        Return retVal
    End Function
End Class
