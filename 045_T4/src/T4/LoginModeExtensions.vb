' Reports whether a LoginMode is one of the two account-creation modes, CreateDemo or CreateReal.
Namespace T4
Public Module LoginModeExtensions

    Public Function IsCreateAccount(ByVal penMode As LoginMode) As Boolean
        Select Case penMode
            Case LoginMode.CreateDemo, LoginMode.CreateReal : Return True
            Case Else : Return False
        End Select
    End Function

End Module
End Namespace
