Imports System.Globalization
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Namespace T4

    ''' <summary>
    ''' Stores a percentage / absolute value which may be specified as either the / the % of the 
    ''' percentage / absolute value.
    ''' e.g.   -
    ''' A price adjustment of .001 (or TickSize) or 0.1%
    ''' It is only valid to use 0.1% if:
    ''' TickSize and InstrumentPrice are known.
    ''' It is only valid to use .001 if:
    ''' TickSize is known.
    ''' 
    ''' e.g. user data is entered as -
    ''' 0.1
    ''' (- this should be interpreted as TickSize)
    ''' or
    ''' %0.1
    ''' (- this should be interpreted as a percentage, and they should just pass the number back to get the value after they've performed any calculations).
    ''' 
    ''' </summary>
    ''' <remarks>This class should NOT have the <see cref="SerializableAttribute"/>, as <c>AssetData</c> uses the custom serialization
    ''' mechanism - it is important to avoid the efforts of efficiency here.</remarks>
    Public Structure PercentOrNumber
        Implements IComparable(Of PercentOrNumber), IEquatable(Of PercentOrNumber), ISerializable
#Disable Warning CA1051 ' Do not declare visible instance fields
        ''' <summary>
        ''' The first character is a marker: "%" means a percentage, any other character means an
        ''' absolute number, and the rest is invariant decimal text. Example: "%0.1" is 0.1 percent,
        ''' "N0.001" is 0.001.
        ''' </summary>
        Private ReadOnly msText As String
#Enable Warning CA1051 ' Do not declare visible instance fields

        Public Shared ReadOnly Empty As PercentOrNumber = New PercentOrNumber("")

        Public ReadOnly Property IsPercentage As Boolean
            Get
                If Me.HasValue Then
                    ' Checked only after HasValue, so indexing the first character never hits an
                    ' empty string. Text with leading spaces is not a percentage.
                    If Me.msText(0) = "%"c Then
                        Return True
                    End If
                End If

                Return False
            End Get
        End Property

        Public ReadOnly Property Value As Decimal
            Get
                Dim lDec As Decimal = Nothing
                If Me.HasValue Then
                    ' The first character is always dropped as the marker, e.g. "N12" gives 12.
                    ' Text that fails to parse gives 0.
                    Decimal.TryParse(msText.Substring(1), NumberStyles.Any, NumberFormatInfo.InvariantInfo, lDec)
                End If
                Return lDec
            End Get
        End Property

        Public ReadOnly Property HasValue As Boolean
            Get
                ' Null, empty and whitespace-only text all count as no value.
                Return Not String.IsNullOrWhiteSpace(Me.msText)
            End Get
        End Property

        ''' <summary>
        ''' 
        ''' </summary>
        ''' <param name="psText">%1234.1234 = Percentage</param>
        ''' <remarks></remarks>
        Public Sub New(psText As String)
            ' Me = New PercentOrNumber() (VB cannot assign Me; the fields start at their defaults)
            msText = psText
        End Sub

        Public Function ToInvariant() As String
            Return Me.msText
        End Function

        Public Shared Function FromInvariant(psInvariant As String) As PercentOrNumber
            Return New PercentOrNumber(psInvariant)
        End Function

        Public Overrides Function ToString() As String
            Return Me.msText
        End Function

        Public Overrides Function GetHashCode() As Integer
            If Not Me.HasValue Then
                Return 0
            End If
            Return Me.msText.GetHashCode()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is PercentOrNumber Then
                Return Equals(DirectCast(obj, PercentOrNumber))
            Else
                Return ToString.Equals(CStr(obj))
            End If
        End Function

        Public Overloads Function Equals(other As PercentOrNumber) As Boolean
            ' Any two instances without a value are equal whatever their text, so Empty equals the
            ' default structure.
            If Me.HasValue AndAlso other.HasValue Then
                Return Me.msText.Equals(other.msText)
            ElseIf Not Me.HasValue AndAlso Not other.HasValue Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Function IEquatable_Equals(other As PercentOrNumber) As Boolean Implements IEquatable(Of PercentOrNumber).Equals
            Return Me.Equals(other)
        End Function

        ''' <summary>
        ''' Compares the whole text, so order follows the marker and then the characters, not
        ''' magnitude: "N10" sorts before "N9". No value sorts first.
        ''' </summary>
        Public Function CompareTo(other As PercentOrNumber) As Integer Implements IComparable(Of PercentOrNumber).CompareTo
            If Me.HasValue AndAlso other.HasValue Then
                Return Me.msText.CompareTo(other.msText)
            ElseIf Not Me.HasValue AndAlso Not other.HasValue Then
                Return 0
            ElseIf Me.HasValue Then
                Return 1
            Else
                Return -1
            End If
        End Function

        Public Shared Operator =(l As PercentOrNumber, r As PercentOrNumber) As Boolean
            Return l.Equals(r)
        End Operator

        Public Shared Operator <>(l As PercentOrNumber, r As PercentOrNumber) As Boolean
            Return Not l.Equals(r)
        End Operator

        Public Sub New(info As SerializationInfo, context As StreamingContext)
            ' Me = New PercentOrNumber() (VB cannot assign Me; the fields start at their defaults)
            For Each lEntry As SerializationEntry In info
                Select Case lEntry.Name
                    Case "p"
                        ' Restores the marker from the entry name, so every non-percentage comes
                        ' back with "N". An instance written without a value has no entry and
                        ' reads back with no value.
                        msText = "%" & Convert.ToString(lEntry.Value, CultureInfo.InvariantCulture)
                    Case "n"
                        msText = "N" & Convert.ToString(lEntry.Value, CultureInfo.InvariantCulture)

                End Select
            Next
        End Sub

        Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            If Me.HasValue Then
                If Me.IsPercentage Then
                    info.AddValue("p", Me.Value)
                Else
                    info.AddValue("n", Me.Value)
                End If
            End If
        End Sub
    End Structure

End Namespace
