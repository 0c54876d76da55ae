' Added for the build: inside namespace T4 the name Fix finds the namespace T4.FIX before the
' Visual Basic function, so Price's calls to Fix go through these.
Namespace T4
    Partial Public Structure Price
        Private Shared Function Fix(pdecValue As Decimal) As Decimal
            Return Microsoft.VisualBasic.Conversion.Fix(pdecValue)
        End Function
        Private Shared Function Fix(pdblValue As Double) As Double
            Return Microsoft.VisualBasic.Conversion.Fix(pdblValue)
        End Function
    End Structure
End Namespace
