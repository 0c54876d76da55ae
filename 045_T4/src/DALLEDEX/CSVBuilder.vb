Imports System
Imports System.Diagnostics
Imports System.Text
Imports System.IO

Namespace T4
''' <summary>
''' Even though CSV files seem like a simple format, there's a surprising number of pitfalls.  This class is intended as a
''' means of easily building up CSV files.  It accounts for encoding numbers, handling special characters, etc.
''' <example>
''' <code>
'''   Dim octs As New CSVBuilder(pbExcludeEquals:=False, pbQuoteNumbers:=False)
'''   For Each it As Item in Items
'''     octs.NewLine()
'''     octs.Append(it.IDTag)
'''     octs.Append(it.IDPath)
'''   Next
'''   Dim CSVData As String = octs.ToString
''' </code>
''' </example>
''' </summary>
Partial Public Class CSVBuilder
  Private Const csDelim = ","
  Private Const csEquals = "="
  Private Const csBackslash = "\"
  Private Const csQuote = """"
  Private Const csEOL = ControlChars.CrLf
#Region " Properties "
  ''' <summary>
  ''' If true, Equals will not be automatically prepended to values.
  ''' </summary>
  Public ReadOnly ExcludeEquals As Boolean = False
  ''' <summary>
  ''' If True, Quotes will be placed around numbers.
  ''' </summary>
  Public ReadOnly QuoteNumbers As Boolean = True
  ''' <summary>
  ''' If true, the first line is output without quotes or equals signs.
  ''' </summary>
  Public ReadOnly RawFirstRow As Boolean = True
#End Region
#Region " Declarations "
  ''' <summary>
  ''' Sentinel texts. A value whose whole text equals one of these is replaced at output time by the
  ''' same column's value from the next or previous line of the same group. The stored text is
  ''' overwritten, so later output calls see the resolved value.
  ''' </summary>
  Public Shared ReadOnly FormulaNext As String = "==Next"
  Public Shared ReadOnly FormulaPrevious As String = "==Prev"
#End Region
  ''' <param name="pbExcludeEquals">If True, Equals will not be automatically prepended to values.</param>
  ''' <param name="pbQuoteNumbers">If True, Double Quotes will be placed around numbers.</param>
  ''' <param name="pbRawFirstRow">If True, The first row of CSV data will be outputted without double quotes or replacement of Quotes with double Quotes</param>
  Public Sub New(ByVal pbExcludeEquals As Boolean, ByVal pbQuoteNumbers As Boolean, Optional ByVal pbRawFirstRow As Boolean = False)
    Me.ExcludeEquals = pbExcludeEquals
    Me.QuoteNumbers = pbQuoteNumbers
    Me.RawFirstRow = pbRawFirstRow
  End Sub
  ''' <summary>
  ''' Given a Group name, Creates a new line in the CSV file.
  ''' </summary>
  Public Sub NewLine(Optional ByVal psGroup As String = "")
    ' Append always adds to the line created here, so NewLine must be called before the first
    ' Append and again after Clear.
    moCurrentLine = New Line(Me, psGroup)
    moLines.Add(moCurrentLine)
  End Sub
  ''' <summary>
  ''' Given a String Value, Creates a Value to be appended to the final Line of the CSV data.
  ''' </summary>
  Public Sub Append(ByVal value As String)
    ' The text is stored as given; quoting, escaping and the "=" prefix are applied only when
    ' output is built.
    moCurrentLine.Values.Add(New Value(value))
  End Sub
  Public Sub Append(ByVal value As String, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    moCurrentLine.Values.Add(New Value(value, piWidth, penAlignment))
  End Sub
  Public Sub Append()
    Me.Append(String.Empty)
  End Sub
  Public Sub Append(ByVal value As Boolean)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Boolean, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Char)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Char, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Byte)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Byte, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  ''' <summary>
  ''' ToString is called on the value directly, so passing Nothing throws.
  ''' </summary>
  Public Sub Append(ByVal value As Object)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Object, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Short)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Short, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Integer)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Integer, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Long)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Long, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Single)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Single, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Double)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Double, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  Public Sub Append(ByVal value As Decimal)
    Me.Append(value.ToString)
  End Sub
  Public Sub Append(ByVal value As Decimal, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
    Me.Append(value.ToString, piWidth, penAlignment)
  End Sub
  ''' <summary>
  ''' Given a format String and its arguments, appends the formatted Value to the final Line of the CSV data.
  ''' </summary>
  Public Sub AppendFormat(ByVal format As String, ByVal ParamArray args() As Object)
    Me.Append(String.Format(format, args))
  End Sub
  ''' <summary>
  ''' Clears the Object of all CSV data.
  ''' </summary>
  Public Sub Clear()

    Me.moLines.Clear()
    Me.moCurrentLine = Nothing
  End Sub

  ''' <summary>
  ''' If Special Formulas such as Next and Previous Values are found, then they are processed.
  ''' </summary>
  Private Sub ProcessFormulas()

    Dim l As Integer
    Dim v As Integer
    ' Lines are resolved top to bottom and each result replaces its sentinel. For example, group
    ' lines [x], [==Prev], [==Prev] resolve to x, x, x, because the third line finds the second
    ' already resolved.
    For l = 0 To Me.moLines.Count - 1

      Dim oLine As Line = Me.moLines.Item(l)
      For v = 0 To oLine.Values.Count - 1
        Dim ocVal As Value = oLine.Values.Item(v)
        Select Case ocVal.Text
          Case FormulaNext
            ocVal.Text = GetFormulaNext(oLine.Group, l, v)
          Case FormulaPrevious
            ocVal.Text = GetFormulaPrevious(oLine.Group, l, v)
        End Select
      Next v

    Next l
  End Sub

  ''' <summary>
  ''' Given the the Group Name, Line Index and Value Index, a Value will be returned based on the next line that relates to the group.
  ''' </summary>
  Private Function GetFormulaNext(ByVal psGroup As String, ByVal piLine As Integer, ByVal piCol As Integer) As String

    ' The search stops at the first line of another group, so a group's lines must be contiguous.
    ' A Next on the group's last line becomes empty.
    Dim l As Integer
    For l = piLine + 1 To Me.moLines.Count - 1
      Dim oLine As Line = Me.moLines.Item(l)
      If oLine.Group <> psGroup Then Return String.Empty
      ' The neighbouring line needs at least piCol+1 values; a shorter line throws, and the output
      ' methods catch and trace it.
      Dim oVal As Value = oLine.Values.Item(piCol)
      Select Case oVal.Text
        Case FormulaNext
          ' Consecutive Next sentinels chain forward. For example, [==Next], [==Next], [y] resolve
          ' to y, y, y.
          Return GetFormulaNext(oLine.Group, l, piCol)
        Case FormulaPrevious
          ' A Prev sentinel is not followed, since it would point back toward the line being
          ' resolved.
          Return String.Empty
        Case Else
          Return oVal.Text
      End Select
    Next
    Return String.Empty
  End Function

  ''' <summary>
  ''' Given the the Group Name, Line Index and Value Index, a Value will be returned based on the previous line that relates to the group.
  ''' </summary>
  Private Function GetFormulaPrevious(ByVal psGroup As String, ByVal piLine As Integer, ByVal piCol As Integer) As String

    Dim l As Integer
    For l = piLine - 1 To 0 Step -1
      Dim oLine As Line = Me.moLines.Item(l)
      If oLine.Group <> psGroup Then Return String.Empty
      Dim oVal As Value = oLine.Values.Item(piCol)
      Select Case oVal.Text
        Case FormulaNext
          Return String.Empty
        Case FormulaPrevious
          Return GetFormulaPrevious(oLine.Group, l, piCol)
        Case Else
          Return oVal.Text
      End Select
    Next
    Return String.Empty
  End Function

  ''' <summary>
  ''' Overrides the Object's ToString Property returning the CSV Data.
  ''' </summary>
  Public Overrides Function ToString() As String

    ' 1-based number of the line being written, reported in the trace if an error occurs.
    Dim lnIndex As Integer = 1
    Try
      ProcessFormulas()
      Dim ocSB As New StringBuilder
      ' Only the first line is ever written raw, and only when RawFirstRow is set.
      Dim iRaw As Boolean = True
      For Each oline As Line In moLines
        ' The line break is excluded here because AppendLine already adds Environment.NewLine.
        ocSB.AppendLine(oline.ToCSV(iRaw AndAlso RawFirstRow, True))
        iRaw = False 'turns "Raw" off for every line after the first row
        lnIndex = lnIndex + 1
      Next
      Dim CSVString As String = ocSB.ToString
      ocSB.Clear()
      Return CSVString
    Catch ex As Exception
      Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder  Line Count={0} Line Progress={1} Error={2}", moLines.Count, lnIndex, ex.ToString))
    End Try
    Return Nothing
  End Function
  Public Function ToFile(path As String, file As String) As String

    Dim lnIndex As Integer = 1
    Try
      ProcessFormulas()
      If Not Directory.Exists(path) Then
        Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder::ToFile  Creating Directory={0}", path))
        Directory.CreateDirectory(path)
      End If
      ' The data is written to a new temp file first. A failure while writing leaves any existing
      ' destination file untouched.
      Dim tmpFile As String = FileIO.FileSystem.GetTempFileName
      Dim fi As New FileInfo(tmpFile)
      Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder::ToFile  Creating Temp File={0}", tmpFile))
      ' This assignment replaces all other attributes of the temp file with Temporary alone.
      fi.Attributes = FileAttributes.Temporary
      Dim iRaw As Boolean = True
      Using fs As FileStream = fi.OpenWrite
        Using sw As New StreamWriter(fs)
          For Each oline As Line In moLines
            sw.WriteLine(oline.ToCSV(iRaw AndAlso RawFirstRow, True))
            iRaw = False 'turns "Raw" off for every line after the first row
            lnIndex = lnIndex + 1
          Next
          sw.Close()
          fs.Close()
        End Using
      End Using
      ' path and file are joined by plain concatenation, so path must end with a directory
      ' separator. The existing file is deleted first because MoveTo throws when the destination
      ' exists.
      If System.IO.File.Exists(path & file) Then
        Try
          System.IO.File.Delete(path & file)
        Catch ex As Exception
          ' A failed delete is only traced; the MoveTo below then fails and the outer handler
          ' traces that.
          Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder::ToFile  Destination file exists.  Error={0} Overwrite=True Temp File={1} to File={2}", ex.ToString, fi.FullName, path & file))
        End Try
      End If
      Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder::ToFile  Moving Temp File={0} to File={1}", fi.FullName, path & file))
      fi.MoveTo(path & file)
      Return path & file
    Catch ex As Exception
      Trace.WriteLine(String.Format("T4Definitions::Util::CSVBuilder::ToFile  Line Count={0} Line Progress={1} Error={2}", moLines.Count, lnIndex, ex.ToString))
    End Try
    ' The result is the written file's path on success and Nothing on failure; details show in the trace output.
    Return Nothing
  End Function
  Public Function ToHTMLTable() As String
    Return ToHTMLTable(0, 0)
  End Function
  Public Function ToHTMLTable(CellPadding As Integer, CellSpacing As Integer) As String

    Me.ProcessFormulas()
    Dim oRows As New List(Of String)
    ' The first line becomes header cells and every later line uses data cells.
    Dim CellDesignator As String = "th"
    For Each ocLine As Line In Me.moLines
      oRows.Add(ocLine.ToHTMLTableRow(CellDesignator))
      CellDesignator = "td"
    Next
    Dim Width As String = ""
    ' A table width is set only when every value on the first line has a positive width. For
    ' example, widths 100 and 50 give width:150px.
    If Me.moLines.Count > 0 Then
      Dim nWidth As Integer = Me.moLines(0).GetWidth
      If nWidth > 0 Then Width = String.Format("style='width:{0}px;'", nWidth)
    End If
    Return String.Format("<table cellspacing='{0}' cellpadding='{1}' {2}>{3}</table>", CellSpacing, CellPadding, Width, String.Join("", oRows))
  End Function

End Class
End Namespace
