' Abstract base for the MIAX Onyx messages: it fixes their message version at 2 and supplies the
' binary field helpers that subclasses use to build and parse payloads. Each Write helper has a
' matching Read helper. The pairs cover timestamps, fixed and variable ASCII strings, month-year
' values, trade dates and nine-decimal prices.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Text
<CLSCompliant(False)> _
Public MustInherit Class MsgMIAXOnyx
    Inherits T4.Messages.Message

    Protected Const mciMessageVersion As Short = 2
    Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1)

    Public Sub New(ByVal penMsgType As T4.Messages.MessageType, ByVal penCategory As MessageCategory)

        MyBase.New(penMsgType, penCategory, mciMessageVersion)

    End Sub

    Public Sub New(ByVal penMsgType As T4.Messages.MessageType, ByVal penCatagory As MessageCategory, _
        ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)

    End Sub

    Protected Sub WriteTimestamp(ByVal writer As BinaryWriter, ByVal timestamp As DateTime)
        ' A tick is 100 ns, so multiplying gives nanoseconds since Epoch; no time-zone conversion
        ' is applied.
        Dim nanoseconds As Long = (timestamp - Epoch).Ticks * 100
        writer.Write(nanoseconds)
    End Sub

    Protected Function ReadTimestamp(ByVal reader As BinaryReader) As DateTime
        Dim nanoseconds As Long = reader.ReadInt64()
        ' Dividing as Decimal and converting with CLng rounds sub-tick values to even rather
        ' than truncating them. For example, 150 ns gives 1.5, which becomes 2 ticks.
        Return Epoch.AddTicks(CLng(CDec(nanoseconds) / 100D))
    End Function

    Protected Sub WritePaddedString(ByVal Writer As BinaryWriter, ByRef psString As String, ByVal piLength As Integer)
        If psString.Length > piLength Then
            Throw New ArgumentOutOfRangeException("psString", psString, String.Format("The string length is greater than the specified length ({0}).", piLength))
        End If
        ' PadRight fills to exactly piLength characters and ASCII yields one byte per character,
        ' so the field is always piLength bytes.
        Writer.Write(Encoding.ASCII.GetBytes(psString.PadRight(piLength, " "c)))
    End Sub

    Protected Function ReadPaddedString(ByVal Reader As BinaryReader, ByVal piLength As Integer) As String
        ' If fewer than piLength bytes remain, ReadBytes returns what is left instead of throwing.
        Return Encoding.ASCII.GetString(Reader.ReadBytes(piLength)).TrimEnd(" "c)
    End Function

    Protected Sub WriteVarString(ByVal Writer As BinaryWriter, ByRef psString As String)
        ' No length is written, so this must be the last field of a payload; ReadVarString takes
        ' everything that remains.
        Writer.Write(Encoding.ASCII.GetBytes(psString))
    End Sub

    Protected Function ReadVarString(ByVal Reader As BinaryReader) As String
        Return Encoding.ASCII.GetString(Reader.ReadBytes(CInt(Reader.BaseStream.Length - Reader.BaseStream.Position)))
    End Function

    Protected Sub WriteMonthYear(ByVal Writer As BinaryWriter, ByVal pdDate As DateTime)
        ' Year times 100 plus month puts the month in the last two decimal digits. ReadMonthYear
        ' splits them with \ 100 and Mod 100 and always returns day 1.
        Dim liMonthYear As UInteger = CUInt(pdDate.Year * 100 + pdDate.Month)
        Writer.Write(liMonthYear)
    End Sub

    Protected Function ReadMonthYear(ByVal Reader As BinaryReader) As DateTime
        Dim liMonthYear As UInteger = Reader.ReadUInt32()
        Return New DateTime(CInt(liMonthYear \ 100), CInt(liMonthYear Mod 100), 1)
    End Function

    Protected Sub WriteTradeDate(ByVal Writer As BinaryWriter, ByVal pdDate As DateTime)
        ' TimeSpan.Days drops the time of day, and the day count must fit in 0 to 65535 for
        ' CUShort.
        Dim liDays As UShort = CUShort((pdDate - Epoch).Days)
        Writer.Write(liDays)
    End Sub

    Protected Function ReadTradeDate(ByVal Reader As BinaryReader) As DateTime
        Dim liDays As UShort = Reader.ReadUInt16()
        Return Epoch.AddDays(liDays)
    End Function

    Protected Sub WritePrice9(ByVal Writer As BinaryWriter, ByVal pdPrice As Decimal)
        ' Prices are stored as integers with nine implied decimals, so 1.25 becomes 1250000000;
        ' CLng rounds any further digits to the nearest value, with ties going to even.
        Dim llPrice As Long = CLng(pdPrice * 1000000000D)
        Writer.Write(llPrice)
    End Sub

    Protected Function ReadPrice9(ByVal Reader As BinaryReader) As Decimal
        Return CDec(Reader.ReadInt64()) / 1000000000D
    End Function
End Class
