' Represents an inclusive span of calendar days, with the time of day stripped by GetDate in the
' two-date constructor so comparisons work on whole days. An empty flag, set only by the
' parameterless constructor, marks a range with no days; Count, Expanded, Intersection, Remove and
' equality test it before looking at the dates. No member changes the fields after construction,
' so methods can return existing instances, including the shared Empty, rather than copies.
' Normalized and Reversed handle ranges whose end precedes their start.
Namespace T4
Public Class DateRange
#Region " Declarations "
  Private mdtStartDate As Date = #1/1/2000#
  Private mdtEndDate As Date = #1/1/2000#
  Private mbIsEmpty As Boolean = True
#End Region
#Region " Properties "
  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return mbIsEmpty
    End Get
  End Property
  Public ReadOnly Property Count() As Integer
    Get
      If mbIsEmpty Then
        Return 0
      End If
      ' Days between the two midnights plus one, since both ends are included: 3/1 to 3/3 gives 2
      ' + 1 = 3.
      Return mdtEndDate.Subtract(mdtStartDate).Days + 1
    End Get
  End Property
  Public ReadOnly Property StartDate() As Date
    Get
      Return mdtStartDate
    End Get
  End Property
  Public ReadOnly Property EndDate() As Date
    Get
      Return mdtEndDate
    End Get
  End Property
  Public ReadOnly Property IsNormal() As Boolean
    Get
      Return mdtEndDate >= mdtStartDate
    End Get
  End Property
#End Region
  Public Shared ReadOnly Empty As DateRange = New DateRange

  Public Sub New()
    mbIsEmpty = True
  End Sub
  Public Sub New(ByVal pdtDateStart As Date, ByVal pdtDateEnd As Date)
    mdtStartDate = GetDate(pdtDateStart)
    mdtEndDate = GetDate(pdtDateEnd)
    mbIsEmpty = False
  End Sub
  ''' <summary>
  ''' Rebuilds the date from year, month and day only, so 3/1 at 15:30 becomes 3/1 at midnight.
  ''' </summary>
  Public Shared Function GetDate(ByVal pdtDate As Date) As Date
    Return New Date(Year:=pdtDate.Year, Month:=pdtDate.Month, Day:=pdtDate.Day, Hour:=0, Minute:=0, Second:=0, Millisecond:=0)
  End Function
  Public Function Contains(ByVal pdtDate As Date) As Boolean
    ' Truncating the argument lets any time on the end date still count as inside.
    pdtDate = GetDate(pdtDate)
    Return pdtDate >= mdtStartDate AndAlso pdtDate <= mdtEndDate
  End Function
  Public Function Intersects(ByVal poRng As DateRange) As Boolean
    ' The third test catches another range that covers this one past both ends, where neither of
    ' its ends lies inside this range.
    Return Contains(poRng.StartDate) _
        OrElse Contains(poRng.EndDate) _
        OrElse ((Me.StartDate >= poRng.StartDate) AndAlso (Me.EndDate <= poRng.EndDate))
  End Function
  Public Function Expanded(ByVal pdtDate As Date) As DateRange
    Return Expanded(New DateRange(pdtDate, pdtDate))
  End Function
  Public Function Expanded(ByVal poRng As DateRange) As DateRange
    ' An empty side contributes nothing, so the other range comes back unchanged.
    If Me.IsEmpty AndAlso Not poRng.IsEmpty Then Return poRng
    If Not Me.IsEmpty AndAlso poRng.IsEmpty Then Return Me
    If Me.IsEmpty AndAlso poRng.IsEmpty Then Return Me
    ' Both sides are normalized first so the earlier start and later end come from ordered bounds:
    ' 3/1–3/5 expanded by 3/10 gives 3/1–3/10.
    Dim rngThisNormal As DateRange = Normalized()
    Dim rngOtherNormal As DateRange = poRng.Normalized()
    Dim dtStart As Date = IIf(rngOtherNormal.StartDate.CompareTo(rngThisNormal.StartDate) < 0, rngOtherNormal.StartDate, rngThisNormal.StartDate)
    Dim dtEnd As Date = IIf(rngOtherNormal.EndDate.CompareTo(rngThisNormal.EndDate) > 0, rngOtherNormal.EndDate, rngThisNormal.EndDate)
    Return New DateRange(dtStart, dtEnd)
  End Function
  Public Function Normalized() As DateRange
    If Not IsNormal Then
      Return Reversed()
    End If
    Return Me
  End Function
  Public Function Reversed() As DateRange
    Return New DateRange(mdtEndDate, mdtStartDate)
  End Function
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    Dim rng As DateRange = TryCast(obj, DateRange)
    If rng Is Nothing Then
      Return False
    End If
    ' Empty ranges compare equal whatever dates they hold, matching the = operator.
    If rng.mbIsEmpty AndAlso Me.mbIsEmpty Then
      Return True
    End If
    Return Date.Compare(rng.mdtStartDate, Me.mdtStartDate) = 0 AndAlso Date.Compare(rng.mdtEndDate, Me.mdtEndDate) = 0
  End Function
  Public Overrides Function GetHashCode() As Integer
    ' XOR is order-independent, so a range and its reverse share a hash code.
    Return (Me.mdtStartDate.GetHashCode Xor Me.mdtEndDate.GetHashCode())
  End Function
  Public Overrides Function ToString() As String
    If IsEmpty Then
      Return "<Empty>"
    End If
    Return String.Format("{0:MM/dd/yyyy} to {1:MM/dd/yyyy}", mdtStartDate, mdtEndDate)
  End Function
  Public Shared Function Intersection(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As DateRange
    If ((poRng1.IsEmpty OrElse poRng2.IsEmpty) OrElse Not poRng1.Intersects(poRng2)) Then
      Return DateRange.Empty
    End If
    ' The overlap takes the later start and the earlier end: 1/1–1/10 and 1/5–1/20 give 1/5–1/10.
    Dim dtStart As Date = IIf((Date.Compare(poRng1.StartDate, poRng2.StartDate) > 0), poRng1.StartDate, poRng2.StartDate)
    Dim dtEnd As Date = IIf((Date.Compare(poRng1.EndDate, poRng2.EndDate) < 0), poRng1.EndDate, poRng2.EndDate)
    'new date range.
    Return New DateRange(dtStart, dtEnd)
  End Function

  Public Shared Function Remove(ByVal r1 As DateRange, ByVal r2 As DateRange) As DateRange()
    'removes a DateRange from another DateRange.
    If r1.IsEmpty Then
      Return New DateRange() {}
    End If
    If r2.IsEmpty OrElse Not r1.Intersects(r2) Then
      Return New DateRange() {r1}
    End If
    ' Keeps the parts of r1 before and after r2, each only if it still runs forward: 1/1–1/10 less
    ' 1/4–1/6 gives 1/1–1/3 and 1/7–1/10, while an r2 covering all of r1 leaves an empty array.
    Dim rngList As New List(Of DateRange)
    Dim rngFirst As New DateRange(r1.StartDate, r2.StartDate.AddDays(-1))
    If rngFirst.IsNormal Then
      rngList.Add(rngFirst)
    End If
    Dim rngLast As New DateRange(r2.EndDate.AddDays(1), r1.EndDate)
    If rngLast.IsNormal Then
      rngList.Add(rngLast)
    End If
    Return rngList.ToArray
  End Function

  Public Shared Operator =(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As Boolean
    If Object.ReferenceEquals(poRng1, poRng2) Then
      Return True
    End If
    'Short-circuit if either is a null DateRange.
    If poRng1 Is Nothing OrElse poRng2 Is Nothing Then
      Return False
    End If
    'Two empty ranges are equal.
    If (poRng1.mbIsEmpty AndAlso poRng2.mbIsEmpty) Then
      Return True
    End If
    Return Date.Compare(poRng1.mdtStartDate, poRng2.mdtStartDate) = 0 AndAlso Date.Compare(poRng1.mdtEndDate, poRng2.mdtEndDate) = 0
  End Operator
  Public Shared Operator <>(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As Boolean
    ' Defined through = so both operators agree on Nothing and empty ranges.
    Return Not (poRng1 = poRng2)
  End Operator
End Class
End Namespace
