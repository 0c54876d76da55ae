' Reads delimited text held in a string one record at a time, returning each record as a list of
' field strings, or Nothing at the end of the data. In quoted mode every field must be wrapped in
' double quotes and fields are separated by quote-comma-quote. Physical lines are joined until the
' accumulated text ends with a quote, so a field may span line breaks. In plain mode each physical
' line is split on bare commas. The shared StringReader advances with every call, and the
' constructor can consume the first record as Header.
Namespace T4
    Public Class CSVReader
        ' Click to http://www.spreadsheetgear.com/spreadsheet-annotations/1079/comma-separated-values-csv-and-writing-multiline-text.aspx
        ' for cool DoubleQuotes!

        Private Const csDelim As String = ","
        Private Const csQuote As String = """"
        Private Const csQuotedDelim As String = """,""" 'Quote Comma Quote
        Private Const csEOL As String = vbCrLf

        Private ReadOnly SR As System.IO.StringReader
        Public ReadOnly Header As List(Of String)
        Private ReadOnly HasQuotes As Boolean
        ' Constructor... note hasQuotes has a hardwired default of True
        '   when called from a sproc
        Public Sub New(psData As String, pbHasHeaderRow As Boolean, pbHasQuotes As Boolean)
            SR = New System.IO.StringReader(psData)
            HasQuotes = pbHasQuotes
            If pbHasHeaderRow Then
                ' Header stays Nothing when no header row is requested.
                Header = ReadLine()
            End If
        End Sub

        ' Read a line
        Public Function ReadLine() As List(Of String)
            If HasQuotes Then
                Dim sData As String = ""
                ' StringReader.ReadLine drops line endings, so joined lines get a bare LF; for
                ' example "x","a and b" become x and a<LF>b.
                Do
                    Dim sLine As String = SR.ReadLine()
                    If sLine Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(sData) Then
                        sData = sLine
                    Else
                        sData = sData & vbLf & sLine
                    End If
                Loop Until sData.EndsWith(csQuote)

                ' When the data is exhausted before any text accumulates, sData stays empty and
                ' Nothing signals the end.
                If String.IsNullOrWhiteSpace(sData) Then
                    Return Nothing
                Else
                    ' Strip Enclosing Quotes
                    sData = sData.Substring(1, sData.Length - 2)
                    ' Splitting on quote-comma-quote keeps commas that sit inside a quoted field;
                    ' for example x","1,2 gives x and 1,2.
                    Dim lsFields As New List(Of String)(sData.Split(New String() {csQuotedDelim}, StringSplitOptions.None))
                    ' Doubled quotes inside a field stand for one quote character.
                    For i As Integer = 0 To lsFields.Count - 1
                        ' For example, the field He said ""hi"" becomes He said "hi".
                        lsFields(i) = lsFields(i).Replace(csQuote & csQuote, csQuote)
                    Next
                    Return lsFields
                End If
            Else
                Dim sLine As String = SR.ReadLine()
                If sLine Is Nothing Then
                    Return Nothing
                Else
                    ' No quote handling here, so a comma inside a value splits it into two fields.
                    Return New List(Of String)(sLine.Split(New String() {csDelim}, StringSplitOptions.None))
                End If
            End If
        End Function

    End Class
End Namespace
