''' <summary>
''' Sorts orders newest first by SubmitTime, because the arguments to Date.Compare are swapped. The
''' same reference compares equal, and Nothing sorts before any order.
''' </summary>
Friend Class OrderComparer
    Implements IComparer(Of Order)

    Public Function Compare(
         ByVal x As Order,
         ByVal y As Order) _
         As Integer Implements System.Collections.Generic.IComparer(Of Order).Compare

        Dim oResult As Integer

        If (x Is y) Then

            oResult = 0

        ElseIf (x Is Nothing) Then

            oResult = -1

        ElseIf (y Is Nothing) Then

            oResult = 1

        Else

            oResult = Date.Compare(y.SubmitTime, x.SubmitTime)

        End If

        Return oResult

    End Function

End Class
