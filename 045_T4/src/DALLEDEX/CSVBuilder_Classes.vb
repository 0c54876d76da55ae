Imports System
Imports System.Net
Imports System.Text

Namespace T4
Partial Public Class CSVBuilder
#Region " Declarations "
  ''' <summary>
  ''' Lines stay in insertion order; formula resolution and every output walk them in this order.
  ''' </summary>
  Private moLines As New List(Of Line)                          'Container for all Lines of the CSV file.
  Private moCurrentLine As Line = Nothing                       'Current Processing Line.
#End Region
  Public Enum Alignment
    NotSet = 0
    Left = 1
    Center = 2
    Right = 3
    Justify = 4
  End Enum
  ''' <summary>
  ''' Width and Alignment are used only by the HTML output; ToCSV ignores them.
  ''' </summary>
  Private Class Value
    Public Text As String
    Public Width As Integer
    Public Alignment As Alignment
    Public Sub New(ByVal psText As String)
      Me.Text = psText
    End Sub
    Public Sub New(ByVal psText As String, ByVal piWidth As Integer, ByVal penAlignment As Alignment)
      Me.Text = psText
      Me.Width = piWidth
      Me.Alignment = penAlignment
    End Sub
  End Class
  Private Class Line
#Region " Declarations "
    Private ReadOnly moParent As CSVBuilder
    Public ReadOnly Group As String
    Public ReadOnly Values As New List(Of Value)
#End Region
    ''' <param name="psGroup">Name of the group the Line belongs to.</param>
    ''' <remarks>Line Object controlled by CSVBuilder Separate Class implementation of the CSVBuilder Object.</remarks>
    Public Sub New(ByVal poParent As CSVBuilder, ByVal psGroup As String)
      Me.moParent = poParent
      Me.Group = psGroup
    End Sub
    ''' <param name="pbRaw">Raw: Meaning output will not check for presence of Equals or Quotes.</param>
    ''' <param name="pbExcludeEOL">If True, .ToCSV will exclude any EOL.</param>
    ''' <remarks>ToCSV function outputs CSV Data for ToString Process of CSVBuilder.</remarks>
    Public Function ToCSV(ByVal pbRaw As Boolean, Optional ByVal pbExcludeEOL As Boolean = False) As String

      Dim sRet As String = String.Empty
      For Each ocVal As Value In Me.Values
        If sRet <> String.Empty Then sRet &= CSVBuilder.csDelim
        Dim sText As String = ocVal.Text
        If pbRaw Then
          sRet &= sText
        Else
          'for the first row of Data (pbRaw), don't replace quotes with quotes.
          Dim sSubText As String = sText.Replace(CSVBuilder.csQuote, CSVBuilder.csQuote & CSVBuilder.csQuote)
          Dim sEquals As String = String.Empty
          'if text contains a delimiter or text contains an equals sign then exclude the equals sign.
          If Not sSubText.Contains(CSVBuilder.csDelim) AndAlso Not sSubText.Contains(CSVBuilder.csEquals) AndAlso Not Me.moParent.ExcludeEquals Then
            sEquals = csEquals
          End If
          Dim sQuote As String = CSVBuilder.csQuote
          If Not moParent.QuoteNumbers Then
            'if not quoting numbers, check if the value is a number.
            Dim dVal As Double = 0
            ' Parsing uses the current culture. Numbers are written unquoted with group separators removed.
            ' For example, 42 becomes =42 and 1,234 becomes 1234 (no prefix, since it contained a
            ' delimiter).
            If Double.TryParse(sSubText, dVal) Then
              sSubText = sSubText.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, "")
              If Not sSubText.Contains(CSVBuilder.csDelim) Then sQuote = ""
            End If
          End If
          sRet &= sEquals & sQuote & sSubText & sQuote
        End If
      Next
      ' The line ends with CRLF only when pbExcludeEOL is False.
      If Not pbExcludeEOL Then sRet &= CSVBuilder.csEOL
      Return sRet
    End Function
    Public Function ToHTMLTableRow(ByVal psCellType As String) As String
      Dim sCells As New StringBuilder
      sCells.Append("<tr>")
      For Each val As Value In Values
        Dim bStyle As Boolean = False
        Dim cWidth As String = ""
        ' A style attribute is written only when a width or an alignment is set. NotSet with zero
        ' width gives a plain cell.
        If val.Width > 0 Then
          bStyle = True
          cWidth = String.Format("width:{0}px;", val.Width)
        End If
        Dim sAlignment As String = ""
        Select Case val.Alignment
          Case Alignment.Left
            bStyle = True
            sAlignment = "text-align:left;"
          Case Alignment.Center
            bStyle = True
            sAlignment = "text-align:center;"
          Case Alignment.Right
            bStyle = True
            sAlignment = "text-align:right;"
          Case Alignment.Justify
            bStyle = True
            sAlignment = "text-align:justify;"
          Case Alignment.NotSet

        End Select
        If bStyle Then
          sCells.AppendFormat("<{0} style='{1}{2}'>{3}</{0}>", psCellType, cWidth, sAlignment, WebUtility.HtmlEncode(val.Text))
        Else
          sCells.AppendFormat("<{0}>{1}</{0}>", psCellType, WebUtility.HtmlEncode(val.Text))
        End If
      Next
      sCells.Append("</tr>")
      Return sCells.ToString
    End Function
    Public Function GetWidth() As Integer
      Dim nWidth As Integer = 0
      For Each ocVal As Value In Me.Values
        ' One value without a positive width makes the whole row report 0, meaning no fixed width.
        ' For example, widths 100, 0, 50 give 0.
        If ocVal.Width <= 0 Then Return 0
        nWidth = nWidth + ocVal.Width
      Next
      Return nWidth
    End Function
  End Class
End Class
End Namespace
