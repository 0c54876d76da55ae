' A thin binary-format reader built on ChartDataReader: each constructor passes its arguments
' straight to the base class. The two overloads without a time limit pass Date.MaxValue, the
' latest representable date, as the most recent allowed time. The only added member reads every
' remaining byte of the underlying stream in one call and marks the reader as at end of file.
Namespace T4
    Public Class ChartDataReaderBin
        Inherits ChartDataReader

#Region " Constructors "

        Protected Friend Sub New(
           ByVal poStream As System.IO.Stream,
           ByVal pdTradeDate As Date,
           ByVal psMarketID As String,
           ByVal penFormatType As ChartDataFormat,
           ByVal penDataType As ChartDataType
        )
            MyBase.New(
                poStream,
                pdTradeDate,
                psMarketID,
                penFormatType,
                penDataType,
                Date.MaxValue
            )
        End Sub

        Protected Friend Sub New(
             ByVal poStream As System.IO.Stream,
            ByVal pdTradeDate As Date,
            ByVal psMarketID As String,
            ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType,
             ByVal pdMostRecentAllowedTime As Date
         )
            MyBase.New(
                poStream,
                pdTradeDate,
                psMarketID,
                penFormatType,
                penDataType,
                pdMostRecentAllowedTime
            )
        End Sub

        Protected Friend Sub New(
           ByVal psData As Byte(),
           ByVal pdTradeDate As Date,
           ByVal psMarketID As String,
           ByVal penFormatType As ChartDataFormat,
           ByVal penDataType As ChartDataType
        )
            MyBase.New(
                psData,
                pdTradeDate,
                psMarketID,
                penFormatType,
                penDataType,
                Date.MaxValue
            )
        End Sub

        Protected Friend Sub New(
             ByVal psData As Byte(),
            ByVal pdTradeDate As Date,
            ByVal psMarketID As String,
            ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType,
            ByVal pdMostRecentAllowedTime As Date
         )
            MyBase.New(
                psData,
                pdTradeDate,
                psMarketID,
                penFormatType,
                penDataType,
                pdMostRecentAllowedTime
            )
        End Sub

        Protected Friend Sub New(
            ByVal poZipEntry As System.IO.Compression.ZipArchiveEntry,
            ByVal pdTradeDate As Date,
            ByVal psMarketID As String,
            ByVal penDataType As ChartDataType
        )
            ' The zip entry overload passes neither a format type nor a most recent allowed time,
            ' so the base class alone decides both for zip input.
            MyBase.New(
                poZipEntry,
                pdTradeDate,
                psMarketID,
                penDataType
            )
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Reads from the stream's current position up to its length, so a 1000-byte stream
        ''' positioned at 240 returns 760 bytes, and a stream already at its end returns an empty
        ''' array. It needs a stream that reports Length, and CInt raises OverflowException if more
        ''' than Integer.MaxValue bytes remain.
        ''' </summary>
        Public Function ReadToEnd() As Byte()
            ' The end-of-file flag is set before the read, so it is already set even if the read
            ' throws.
            mbEof = True
            Return BinReader.ReadBytes(CInt(BinReader.BaseStream.Length - BinReader.BaseStream.Position))
        End Function

#End Region

    End Class
End Namespace
