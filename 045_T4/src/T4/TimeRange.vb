' Represents a span between two DateTime values with an explicit empty state, and offers
' containment, overlap, expansion, intersection and subtraction. Instances never change after
' construction, so every operation returns a new range or an existing instance. A range may be
' reversed, with its end before its start. Expanded normalizes both sides first, while Contains,
' Intersects, Intersection and Remove use the dates as they stand.
Namespace T4

    Public Class TimeRange
        Public Shared ReadOnly Empty As New TimeRange

        Public ReadOnly Property StartDate As DateTime
        Public ReadOnly Property EndDate As DateTime
        ''' <summary>
        ''' True only for the parameterless constructor, whose dates stay at DateTime.MinValue.
        ''' </summary>
        Private mbIsEmpty As Boolean = True

        Public Sub New()
            Me.mbIsEmpty = True
        End Sub

        Public Sub New(pdtDateStart As DateTime, pdtDateEnd As DateTime)
            MyBase.New()
            _StartDate = pdtDateStart
            _EndDate = pdtDateEnd
            Me.mbIsEmpty = False
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Me.mbIsEmpty
            End Get
        End Property

        Public ReadOnly Property IsNormal As Boolean
            Get
                Return Me.EndDate >= Me.StartDate
            End Get
        End Property

        Public Function Contains(pdtDate As DateTime) As Boolean
            ' Both ends are inclusive, and the empty flag is not checked; for a reversed range no
            ' date passes both tests.
            Return pdtDate >= Me.StartDate AndAlso pdtDate <= Me.EndDate
        End Function

        Public Function Intersects(poRng As TimeRange) As Boolean
            ' Ranges that only touch still count, so 1–10 and 10–20 intersect through the shared
            ' end point. The third test catches this range lying wholly inside the other, where
            ' neither of the other's ends falls within this one.
            Return Me.Contains(poRng.StartDate) OrElse
                Me.Contains(poRng.EndDate) OrElse
                (Me.StartDate >= poRng.StartDate AndAlso Me.EndDate <= poRng.EndDate)
        End Function

        Public Function Expanded(pdtDate As DateTime) As TimeRange
            Return Me.Expanded(New TimeRange(pdtDate, pdtDate))
        End Function
        Public Function Expanded(poRng As TimeRange) As TimeRange
            ' An empty side contributes nothing, so the other side is returned as it is, reversed
            ' or not.
            If Me.IsEmpty AndAlso Not poRng.IsEmpty Then
                Return poRng
            ElseIf Not Me.IsEmpty AndAlso poRng.IsEmpty Then
                Return Me
            ElseIf Me.IsEmpty AndAlso poRng.IsEmpty Then
                Return Me
            Else
                ' Both sides are normalized before taking the earlier start and the later end,
                ' e.g. a reversed 10→5 expanded with the date 12 gives 5→12.
                Dim oBase = Me.Normalized()
                Dim oOther = poRng.Normalized()
                Dim dtStart As DateTime = If(oOther.StartDate.CompareTo(oBase.StartDate) < 0,
                                        oOther.StartDate, oBase.StartDate)
                Dim dtEnd As DateTime = If(oOther.EndDate.CompareTo(oBase.EndDate) > 0,
                                        oOther.EndDate, oBase.EndDate)
                Return New TimeRange(dtStart, dtEnd)
            End If
        End Function

        Public Function Normalized() As TimeRange
            If Not Me.IsNormal Then
                Return Me.Reversed()
            End If
            Return Me
        End Function

        Public Function Reversed() As TimeRange
            Return New TimeRange(Me.EndDate, Me.StartDate)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim oOther = TryCast(obj, TimeRange)
            If (CObj(oOther) Is Nothing) Then Return False
            ' Two empty ranges are equal regardless of their dates; otherwise both dates must
            ' match.
            If (oOther.mbIsEmpty AndAlso Me.mbIsEmpty) Then Return True

            Return oOther.StartDate = Me.StartDate AndAlso oOther.EndDate = Me.EndDate
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' XOR makes a range and its reverse hash alike, while Equals still tells them apart.
            Return Me.StartDate.GetHashCode() Xor Me.EndDate.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            If (Me.IsEmpty) Then
                Return "<Empty>"
            Else
                Return $"{Me.StartDate:MM/dd/yyyy HH:mm:ss.fff} to {Me.EndDate:MM/dd/yyyy HH:mm:ss.fff}"
            End If
        End Function

        Public Shared Function Intersection(poRng1 As TimeRange, poRng2 As TimeRange) As TimeRange
            If (poRng1.IsEmpty OrElse poRng2.IsEmpty OrElse
                Not poRng1.Intersects(poRng2)) Then
                Return TimeRange.Empty
            End If

            ' Takes the later start and the earlier end: 1–10 with 5–20 gives 5–10.
            Dim dtNewStart As DateTime = If(poRng1.StartDate > poRng2.StartDate, poRng1.StartDate, poRng2.StartDate)
            Dim dtNewEnd As DateTime = If(poRng1.EndDate < poRng2.EndDate, poRng1.EndDate, poRng2.EndDate)

            Return New TimeRange(dtNewStart, dtNewEnd)
        End Function

        Public Shared Function Remove(r1 As TimeRange, r2 As TimeRange) As TimeRange()
            If Not r1.Intersects(r2) Then
                Return {r1}
            Else
                Dim result As New List(Of TimeRange)
                ' Subtraction works in whole days: the left piece ends the day before r2 starts
                ' and the right piece begins the day after r2 ends. Days 1–31 minus days 10–15
                ' yields 1–9 and 16–31. When r2 covers r1, both pieces come out reversed and are
                ' dropped, leaving an empty array.
                Dim left = New TimeRange(r1.StartDate, r2.StartDate.AddDays(-1))
                If left.IsNormal Then result.Add(left)
                Dim right = New TimeRange(r2.EndDate.AddDays(1), r1.EndDate)
                If right.IsNormal Then result.Add(right)
                Return result.ToArray()
            End If
        End Function

        Public Shared Operator =(poRng1 As TimeRange, poRng2 As TimeRange) As Boolean
            ' The same reference, including both being Nothing, is equal; only one being Nothing
            ' is not.
            If (poRng1 Is poRng2) Then Return True

            If (poRng1 Is Nothing OrElse poRng2 Is Nothing) Then Return False

            If (poRng1.mbIsEmpty AndAlso poRng2.mbIsEmpty) Then Return True

            Return (poRng1.StartDate = poRng2.StartDate) AndAlso (poRng1.EndDate = poRng2.EndDate)
        End Operator
        Public Shared Operator <>(poRng1 As TimeRange, poRng2 As TimeRange) As Boolean
            Return Not (poRng1 = poRng2)
        End Operator

    End Class

End Namespace
