' Supplies the binary and text variants of ChartDataReader. Each variant is a set of pass-through
' constructors plus a ReadToEnd that drains whatever the base reader has not yet consumed.
' Constructors without a most-recent-allowed time pass Date.MaxValue, so no cutoff is applied. The
' zip entry constructors take no format type. ReadToEnd sets the inherited end flag before
' returning the remainder.
Imports System.IO.Compression
Imports T4

Namespace T4
    Public Class ChartDataReaderBin
        Inherits ChartDataReader
        ''' <summary>
        ''' The binary source can be a stream, a byte array or a zip entry; the overloads differ
        ''' only in what they forward to the base constructor.
        ''' </summary>
        Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
            MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
        End Sub
        Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
            MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End Sub
        Protected Friend Sub New(ByVal psData As Byte(), ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
            MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
        End Sub
        Protected Friend Sub New(ByVal psData As Byte(), ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
            MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End Sub
        Protected Friend Sub New(ByVal poZipEntry As ZipArchiveEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, _
            ByVal penDataType As ChartDataType)
            MyBase.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
        End Sub
        Public Function ReadToEnd() As Byte()
            mbEof = True
            ' Returns the bytes from the current position to the end of the stream, so a second
            ' call returns an empty array; CInt keeps the remainder within Integer range and
            ' throws OverflowException beyond it.
            Return BinReader.ReadBytes(CInt(BinReader.BaseStream.Length - BinReader.BaseStream.Position))
        End Function
    End Class
    Public Class ChartDataReaderText
        Inherits ChartDataReader
        ''' <summary>
        ''' The text source can be a stream, a string or a zip entry, with the same Date.MaxValue
        ''' default as the binary overloads.
        ''' </summary>
        Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
            MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
        End Sub
        Protected Friend Sub New(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
            MyBase.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End Sub
        Protected Friend Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType)
            MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
        End Sub
        Protected Friend Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
            MyBase.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
        End Sub
        Protected Friend Sub New(ByVal poZipEntry As ZipArchiveEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, _
            ByVal penDataType As ChartDataType)
            MyBase.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
        End Sub
        Public Function ReadToEnd() As String
            mbEof = True
            ' TextReader.ReadToEnd returns the rest of the text from the current position, so a
            ' second call returns an empty string.
            Return TextReader.ReadToEnd()
        End Function
    End Class
End Namespace
