Option Strict On
Option Explicit On

Imports System.Management
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json


Namespace T4
    Public Class ByteUtil

        Public Const KBytes As Long = 1024
        Public Const MBytes As Long = KBytes * 1024
        Public Const GBytes As Long = MBytes * 1024
        Public Const TBytes As Long = GBytes * 1024
        Public Const BytesToBitsMulitiplier As Double = 8.0#
        Public Const BytesTokBitsMulitiplier As Double = BytesToBitsMulitiplier / KBytes
        Public Const BytesTomBitsMulitiplier As Double = BytesToBitsMulitiplier / MBytes

        Shared Sub New()
            'CODE PAGE
            ' (.NET Framework has the code pages built in.) System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        End Sub

        Public Shared Function ToBase36(ByVal piValue As Integer) As String
            If piValue >= 36 Then
                Dim sFirst As String = ToBase36(piValue \ 36)
                Dim nRemainder As Integer = piValue Mod 36
                If nRemainder > 9 Then
                    Return sFirst & Chr(65 + nRemainder - 10)
                Else
                    Return sFirst & nRemainder
                End If
            Else
                If piValue > 9 Then
                    Return Chr(65 + piValue - 10)
                Else
                    Return (piValue).ToString
                End If
            End If
        End Function


        Public Shared Function FromBase36(ByVal psValue As String) As Integer
            Dim nReturn As Integer = 0
            Dim sChar As String
            For nIndex As Integer = 0 To psValue.Length - 1
                sChar = psValue.Substring(nIndex, 1)
                If IsNumeric(sChar) Then
                    nReturn += Convert.ToInt32(sChar) * Convert.ToInt32(Math.Pow(36, psValue.Length - nIndex - 1))
                Else
                    nReturn += (Asc(sChar) - 55) * Convert.ToInt32(Math.Pow(36, psValue.Length - nIndex - 1))
                End If
            Next
            Return nReturn
        End Function

        ''' <summary>
        ''' This is no longer code page independent
        ''' </summary>
        ''' <param name="piValue"></param>
        ''' <returns></returns>
        <Obsolete("Do not use - no longer code page independent")>
        Public Shared Function ToBase224(ByVal piValue As Integer) As String

            If piValue < 0 Then
                Return SafeChr(31) & ToBase224(Math.Abs(piValue))
            End If

            If piValue >= 224 Then
                Dim sFirst As String = ToBase224(piValue \ 224)
                Dim nRemainder As Integer = piValue Mod 224
                Return sFirst & SafeChr(32 + nRemainder)
            Else
                Return SafeChr(32 + piValue)
            End If
        End Function

        ''' <summary>
        ''' This is no longer code page independent
        ''' </summary>
        ''' <param name="plValue"></param>
        ''' <returns></returns>
        <Obsolete("Do not use - no longer code page independent")>
        Public Shared Function ToBase224(ByVal plValue As Long) As String
            If plValue < 0 Then
                Return SafeChr(31) & ToBase224(Math.Abs(plValue))
            End If

            If plValue >= 224 Then
                Dim sFirst As String = ToBase224(plValue \ 224)
                Dim nRemainder As Long = plValue Mod 224
                Return sFirst & SafeChr(32 + Convert.ToInt32(nRemainder))
            Else
                Return SafeChr(32 + Convert.ToInt32(plValue))
            End If
        End Function

        ''' <summary>
        ''' This is no longer code page independant
        ''' </summary>
        ''' <param name="psValue"></param>
        ''' <returns></returns>
        <Obsolete("Do not use - no longer code page independent")>
        Public Shared Function FromBase224(ByVal psValue As String) As Long

            Dim sValue As String = psValue

            Dim nMultiplier As Integer = 1

            If sValue(0) = SafeChr(31)(0) Then
                nMultiplier = -1
                sValue = sValue.Remove(0, 1)
            End If

            Dim nReturn As Long = 0

            For nIndex As Integer = 0 To sValue.Length - 1
                Dim sChar As String = sValue.Substring(nIndex, 1)
                nReturn += (SafeAsc(sChar) - 32) * Convert.ToInt64(Math.Pow(224, sValue.Length - nIndex - 1))
            Next

            Return nMultiplier * nReturn
        End Function

        ''' <summary>
        ''' This no longer does what it is supposed to. 
        ''' </summary>
        ''' <param name="piAsc"></param>
        ''' <returns></returns>
        <Obsolete("Do not use - no longer does what it was supposed to")>
        Public Shared Function SafeChr(ByVal piAsc As Integer) As String
            Return Chr(piAsc)
        End Function

        ''' <summary>
        ''' This no longer does what it is supposed to. 
        ''' </summary>
        ''' <param name="psChar"></param>
        ''' <returns></returns>
        <Obsolete("Do not use - no longer does what it was supposed to")>
        Public Shared Function SafeAsc(ByVal psChar As String) As Integer
            Return Asc(psChar)
        End Function

        Public Shared Function ThreeStateToBoolean(ByVal penState As ThreeState) As Boolean
            Return (penState = ThreeState.True)
        End Function

        Public Shared Function BooleanToThreeState(ByVal pbBool As Boolean) As ThreeState
            If pbBool Then
                Return ThreeState.True
            Else
                Return ThreeState.False
            End If
        End Function

        Public Shared Function BooleanToYesBlank(ByVal pbBool As Boolean) As String
            If pbBool Then
                Return "Yes"
            Else
                Return ""
            End If
        End Function

        Public Shared Function BooleanToYesNo(ByVal pbBool As Boolean) As String
            If pbBool Then
                Return "Yes"
            Else
                Return "No"
            End If
        End Function

        Public Shared Function ShtMakeWord(ByVal loWord As Byte, ByVal hiWord As Byte) As Short
            Return CType((CType(CShort(hiWord) << 8, Short) Or (loWord And 255)), Short)
        End Function

        Public Shared Function ShtLoWord(ByVal word As Short) As Byte
            Return CType((word And 255), Byte)
        End Function

        Public Shared Function ShtHiWord(ByVal word As Short) As Byte
            Return CType(word >> 8, Byte)
        End Function

        Public Shared Function IntMakeWord(ByVal loWord As Short, ByVal hiWord As Short) As Integer
            Return CInt(hiWord) << 16 Or (CInt(loWord) And &HFFFF)
        End Function

        Public Shared Function IntLoWord(ByVal word As Integer) As Short
            Return CType((word << 16) >> 16, Short)
        End Function

        Public Shared Function IntHiWord(ByVal word As Integer) As Short
            Return CType(word >> 16, Short)
        End Function

        Public Shared Function LngMakeWord(ByVal loWord As Integer, ByVal hiWord As Integer) As Long
            Return CLng(hiWord) << 32 Or (loWord And &HFFFFFFFFL)
        End Function

        Public Shared Function LngLoWord(ByVal word As Long) As Integer
            Return CInt(word And &HFFFFFFFFL)
        End Function

        Public Shared Function LngHiWord(ByVal word As Long) As Integer
            Return CInt(word >> 32)
        End Function

        ''' <summary>
        ''' IPV4Address bit mask operations 
        ''' </summary>
        <CLSCompliant(False)>
        Public Structure IPV4Address
            Private _Value As UInt32
            Private _Mask As UInt32

            Public Property Value As UInt32
                Get
                    Return _Value
                End Get
                Private Set(ByVal newValue As UInt32)
                    _Value = newValue
                End Set
            End Property

            Public Property Mask As UInt32
                Get
                    Return _Mask
                End Get
                Private Set(ByVal newValue As UInt32)
                    _Mask = newValue
                End Set
            End Property

            Public Shared Function FromString(ByVal address As String) As IPV4Address
                Return FromString(address, 32)
            End Function

            Public Shared Function FromString(ByVal address As String, ByVal maskLength As Integer) As IPV4Address
                Dim addrBytes As String() = address.Split("."c)
                Dim value As UInt32 = (UInt32.Parse(addrBytes(0)) << 24) + (UInt32.Parse(addrBytes(1)) << 16) + (UInt32.Parse(addrBytes(2)) << 8) + UInt32.Parse(addrBytes(3))
                Return New IPV4Address(value, maskLength)
            End Function

            Public Sub New(ByVal value As UInt32)
                Me._Value = value
                Me._Mask = UInt32.MaxValue
            End Sub

            Public Sub New(ByVal value As UInt32, ByVal maskLength As Integer)
                If maskLength < 0 OrElse maskLength > 32 Then Throw New ArgumentOutOfRangeException("maskLength", "Must be 0 to 32")
                Me._Value = value
                If maskLength = 32 Then
                    Me._Mask = UInt32.MaxValue
                Else
                    Me._Mask = Not Convert.ToUInt32((1 << 32 - maskLength) - 1)
                End If
                If (Me._Value And Me._Mask) <> Me._Value Then Throw New ArgumentException("Address value must be contained in mask")
            End Sub

            Public Function Contains(ByVal address As IPV4Address) As Boolean
                If (Me.Mask And address.Mask) = Me.Mask Then
                    Return ((address.Value And Me.Mask) = Me.Value)
                End If
                Return False
            End Function

            Public Overrides Function ToString() As String
                Dim str As String = String.Format("{0}.{1}.{2}.{3}", Me._Value >> 24, Me._Value >> 16 And 255, Me._Value >> 8 And 255, Me._Value And 255)
                If Me._Mask <> UInt32.MaxValue Then
                    str &= "/" & String.Format("{0}.{1}.{2}.{3}", Me._Mask >> 24, Me._Mask >> 16 And 255, Me._Mask >> 8 And 255, Me._Mask And 255)
                End If
                Return str
            End Function
        End Structure

        ''' <summary>
        ''' Conversions from Bytes
        ''' </summary>
        ''' <remarks>
        ''' Accurate only when the bits are unsigned and there is no overhead.  Differences have been noted when the bits include a checksum,
        ''' or are signed requiring one more bit.  Conversions are inacurate if the times for the measured interval are not persistent (always equal)
        ''' </remarks>
        Public Shared Function BytesToBits(ByVal pdblBytes As Double) As Double
            Return pdblBytes * BytesToBitsMulitiplier
        End Function

        Public Shared Function BytesTokBits(ByVal pdblBytes As Double) As Double
            Return pdblBytes * BytesTokBitsMulitiplier
        End Function

        Public Shared Function BytesTomBits(ByVal pdblBytes As Double) As Double
            Return pdblBytes * BytesTomBitsMulitiplier
        End Function

        Public Shared Function BitsToBytes(ByVal pdblBits As Double) As Double
            Return pdblBits / BytesToBitsMulitiplier
        End Function

        Public Shared Function kBitsToBytes(ByVal pdblkBits As Double) As Double
            Return pdblkBits / BytesTokBitsMulitiplier
        End Function

        Public Shared Function mBitsToBytes(ByVal pdblmBits As Double) As Double
            Return pdblmBits / BytesTomBitsMulitiplier
        End Function

        ''' <summary>
        ''' Base 64 for URL encode/decode functions.  Alphabet: 0-9, A-Z, a-z, _ and -.
        ''' </summary>
        ''' <remarks>
        ''' Base 64 URL encoding is safe to be used in a URL without the need to do any additional character
        ''' escaping for the URL.  Its output cannot contain the "+", "/" and "=" characters, which are
        ''' special characters to URIs. The "+" and "/" characters are substituted with "-" and "_", respectively,
        ''' and the impertinent padding character "=" is removed from the end of the URL if the input padded with
        ''' less than 3 bytes.
        ''' </remarks>
        ''' <param name="input">The value to be encoded into a URL-safe string.</param>
        ''' <returns>The Base 64 URL encoded string of the input value.</returns>
        Public Shared Function ToBase64ForUrlString(ByVal input() As Byte) As String
            Dim encodedString As StringBuilder = New StringBuilder(Convert.ToBase64String(input).TrimEnd("="c))
            encodedString.Replace("+"c, "-"c)
            encodedString.Replace("/"c, "_"c)
            Return encodedString.ToString()
        End Function

        ''' <summary>
        ''' Base 64 for URL decode function.  Alphabet: 0-9, A-Z, a-z, _ and -.
        ''' </summary>
        ''' <remarks>
        ''' For additional information regarding the URL encoding characteristics,
        ''' please see MSDN's .NET Framework 4, Convert.ToBase64String(byte[]) Method
        ''' entry, see ToBase64ForUrlString(ByVal input() As Byte) for the Base 64
        ''' URL encoding function.
        ''' </remarks>
        ''' <param name="base64ForUrlInput">The value to be decoded from a URL-safe string.</param>
        ''' <returns>The Base 64 decoded value of the input URL string.</returns>
        Public Shared Function FromBase64ForUrlString(ByVal base64ForUrlInput As String) As Byte()
            Dim paddingCount As Integer = If((base64ForUrlInput.Length Mod 4) = 0, 0, 4 - (base64ForUrlInput.Length Mod 4))
            Dim encodedString As StringBuilder = New StringBuilder(base64ForUrlInput, base64ForUrlInput.Length + paddingCount)
            encodedString.Append(String.Empty.PadRight(paddingCount, "="c))
            encodedString.Replace("-"c, "+"c)
            encodedString.Replace("_"c, "/"c)
            Return Convert.FromBase64String(encodedString.ToString())
        End Function
    End Class

End Namespace
