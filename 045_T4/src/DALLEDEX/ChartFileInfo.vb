' Parses a chart file's name into exchange, contract, optional group, market, trade date, format
' and data type, and records whether the name is valid. The name is split on dashes as
' exchange-contract[(group)]-market-yyyyMMdd-type.extension. The market part may itself contain
' dashes, or be absent for a consolidated file. Each failed check clears IsValid instead of
' throwing, and any exception during parsing is logged through Trace and also clears it. In DEBUG
' builds TRACE is defined, so those Trace calls are compiled in.
#If DEBUG = True Then
#Const TRACE = True
#End If

Imports System.IO.Compression
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Namespace T4

    Public Class ChartFileInfo
#If DEBUG Then
        ''' <summary>
        ''' Debug-only, and leaves every field at its default with IsValid still True.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
#End If
        ''' <summary>
        ''' Validation runs in order: date, then extension, then data type. Each later step runs
        ''' only while IsValid is still True. A name with fewer than two dash parts throws on the
        ''' index and ends up invalid through the Catch.
        ''' </summary>
        Public Sub New(psFilePath As String)
            Try
                Me.FilePath = psFilePath

                ' Parse info from file name.
                Dim larrFileName() As String = Path.GetFileName(psFilePath).Split("-"c)
                Me.ExchangeID = larrFileName(0)
                ' ParseContractID fills GroupID by reference while returning the contract part.
                Me.ContractID = ChartFormat.SafeToContractID(ParseContractID(larrFileName(1), Me.GroupID))
                Me.MarketID = ParseMarketID(Path.GetFileName(psFilePath))
                ' A name of exactly four dash parts yields no market ID and is treated as
                ' consolidated.
                If Not String.IsNullOrEmpty(Me.MarketID) Then
                    Me.IsConsolidated = False
                Else
                    ' For consolidated file, use empty string for MarketID.
                    Me.MarketID = String.Empty
                    Me.IsConsolidated = True
                End If
                ' this space counts the file as invalid if it cannot get the date which is need to get the correct market name
                If Not Date.TryParseExact(larrFileName(larrFileName.Length - 2), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Me.TradeDate) Then
                    Me.IsValid = False
                End If

                Dim lsFileExtension As String

                If Me.IsValid Then
                    ' Extension matching ignores case, and both .t4bin and .t4c map to T4Bin.
                    lsFileExtension = Path.GetExtension(Me.FilePath).ToLower
                    Select Case lsFileExtension
                        Case ".t4bin" : Me.Format = ChartDataFormat.T4Bin
                        Case ".t4c" : Me.Format = ChartDataFormat.T4Bin
                        Case ".csv" : Me.Format = ChartDataFormat.CSV
                        Case Else
                            Trace.WriteLine(String.Format("ChartFileInfo(), Invalid file extension '{0}'.", Me.FilePath), "Error")
                            Me.IsValid = False
                    End Select
                End If
                If Me.IsValid Then
                    ' Parse ChartDataType from file name.
                    Dim larrFileEnd() As String = larrFileName(larrFileName.Length - 1).Split("."c)
                    If (larrFileEnd.Length <> 2) OrElse (Not [Enum].TryParse(larrFileEnd(0), Me.DataType)) Then
                        Trace.WriteLine(String.Format("ChartFileInfo(), Invalid chart data type in file name '{0}'.", Me.FilePath), "Error")
                        Me.IsValid = False
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ChartFileInfo(), Error parsing filename '{0}', {1}", Me.FilePath, ex.ToString), "Error")
                Me.IsValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Same parsing as the path constructor, applied to the archive entry's Name, so FilePath
        ''' holds only the entry's file name.
        ''' </summary>
        Public Sub New(zipentry As ZipArchiveEntry)
            Try
                Me.FilePath = zipentry.Name

                ' Parse info from file name.
                Dim larrFileName() As String = Path.GetFileName(Me.FilePath).Split("-"c)
                Me.ExchangeID = larrFileName(0)
                Me.ContractID = ChartFormat.SafeToContractID(ParseContractID(larrFileName(1), Me.GroupID))
                Me.MarketID = ParseMarketID(Path.GetFileName(Me.FilePath))
                If Not String.IsNullOrEmpty(Me.MarketID) Then
                    Me.IsConsolidated = False
                Else
                    ' For consolidated file, use empty string for MarketID.
                    Me.MarketID = String.Empty
                    Me.IsConsolidated = True
                End If
                If Not Date.TryParseExact(larrFileName(larrFileName.Length - 2), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Me.TradeDate) Then
                    Me.IsValid = False
                End If

                Dim lsFileExtension As String

                If Me.IsValid Then
                    lsFileExtension = Path.GetExtension(Me.FilePath).ToLower
                    Select Case lsFileExtension
                        Case ".t4bin" : Me.Format = ChartDataFormat.T4Bin
                        Case ".t4c" : Me.Format = ChartDataFormat.T4Bin
                        Case ".csv" : Me.Format = ChartDataFormat.CSV
                        Case Else
                            Trace.WriteLine(String.Format("ChartFileInfo(), Invalid file extension '{0}'.", Me.FilePath), "Error")
                            Me.IsValid = False
                    End Select
                End If
                If Me.IsValid Then
                    ' Parse ChartDataType from file name.
                    Dim larrFileEnd() As String = larrFileName(larrFileName.Length - 1).Split("."c)
                    If (larrFileEnd.Length <> 2) OrElse (Not [Enum].TryParse(larrFileEnd(0), Me.DataType)) Then
                        Trace.WriteLine(String.Format("ChartFileInfo(), Invalid chart data type in file name '{0}'.", Me.FilePath), "Error")
                        Me.IsValid = False
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ChartFileInfo(), Error parsing filename '{0}', {1}", Me.FilePath, ex.ToString), "Error")
                Me.IsValid = False
            End Try
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return Path.GetFileName(Me.FilePath)
            End Get
        End Property

        ''' <summary>
        ''' Consolidated files show the group when there is one and no market, and invalid ones show
        ''' only the path.
        ''' </summary>
        Public Overrides Function ToString() As String
            If IsValid Then
                If IsConsolidated Then
                    If Not String.IsNullOrEmpty(Me.GroupID) Then
                        Return String.Format("[E: {0}, C: {1}, Group: {2}, Path: '{3}']",
                                             Me.ExchangeID, Me.ContractID, Me.GroupID, Me.FilePath)
                    Else
                        Return String.Format("[E: {0}, C: {1}, Path: '{2}']",
                                             Me.ExchangeID, Me.ContractID, Me.FilePath)
                    End If
                Else
                    Return String.Format("[E: {0}, C: {1}, M: {2}, Path: '{3}']",
                                         Me.ExchangeID, Me.ContractID, Me.MarketID, Me.FilePath)
                End If
            Else
                Return String.Format("[INVALID, Path: '{0}']", Me.FilePath)
            End If
        End Function

        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly MarketID As String
        Public ReadOnly GroupID As String
        Public ReadOnly IsConsolidated As Boolean
        Public ReadOnly FilePath As String
        Public ReadOnly DataType As ChartDataType
        Public ReadOnly Format As ChartDataFormat
        Public ReadOnly TradeDate As Date
        ''' <summary>
        ''' Starts True and is set False only by the constructors' checks.
        ''' </summary>
        Public ReadOnly IsValid As Boolean = True

        ''' <summary>
        ''' Needs more than four dash parts. The first two and last two are dropped and the rest are
        ''' rejoined with dashes, so for "EX-C-M1-A-yyyyMMdd-Trade.csv" the market ID is built from
        ''' "M1-A". Four or fewer parts return an empty string.
        ''' </summary>
        Private Shared Function ParseMarketID(filename As String) As String
            Dim lsMarketID As String
            Dim larrMarketElements As List(Of String)

            ' Remove first 2 and last 2 fields.
            larrMarketElements = New List(Of String)(filename.Split("-"c))
            If larrMarketElements.Count > 4 Then
                larrMarketElements.RemoveAt(0) ' exchange ID
                larrMarketElements.RemoveAt(0) ' contract ID
                larrMarketElements.RemoveAt(larrMarketElements.Count - 1) ' data type
                larrMarketElements.RemoveAt(larrMarketElements.Count - 1) ' tradedate
                lsMarketID = ChartFormat.SafeToMarketID(String.Join("-", larrMarketElements.ToArray))

            Else
                lsMarketID = String.Empty
            End If

            Return lsMarketID

        End Function

        ''' <summary>
        ''' The regex is not anchored at the start and takes the first run of characters without
        ''' parentheses, and it captures the group only when a parenthesised part ends the string.
        ''' "ABC" gives contract ABC with an empty group. "A(B)C" gives contract A and an empty
        ''' group, because "(B)" is not at the end.
        ''' </summary>
        Private Shared Function ParseContractID(contractid As String, ByRef groupid As String) As String
            ' Contract id may end with a group id in brackets, e.g. GE(G1) where G1 is the group id.
            Dim lsPattern As String = "(?<contractid>[^\(\)]+)(?:\((?<groupid>[^\(\)]+)\)$)?"
            Dim lsMatch As Match

            lsMatch = Regex.Match(contractid, lsPattern)
            If lsMatch.Groups("groupid").Success Then
                groupid = lsMatch.Groups("groupid").Value
            Else
                groupid = ""
            End If
            Return lsMatch.Groups("contractid").Value
        End Function


    End Class

End Namespace
