Imports System
Imports System.Collections.Generic
Imports System.IO

Namespace T4
Public Class CSVReader
  Private Const csDelim = ","
  Private Const csQuote = """"
  Private Const csQuotedDelim = ""","""
  Private Const csEOL = ControlChars.CrLf
  Private ReadOnly SR As StringReader
  Public ReadOnly Header As List(Of String)
  Private ReadOnly HasQuotes As Boolean

  ''' <summary>
  ''' The header row is consumed here, so the first ReadLine call returns the first data row. Header
  ''' is Nothing when there is no header row.
  ''' </summary>
  Public Sub New(ByVal psData As String, ByVal pbHasHeaderRow As Boolean, ByVal pbHasQuotes As Boolean)
    SR = New StringReader(psData)
    HasQuotes = pbHasQuotes
    If pbHasHeaderRow Then
      Header = ReadLine()
    End If
  End Sub

  Public Function ReadLine() As List(Of String)

    Dim sRawData As String
    If Me.HasQuotes Then
      Dim sRawLine As String = ""
      Do
        'a quoted value may span several lines, so read until the line ends with a quote
        sRawData = Me.SR.ReadLine
        If sRawData Is Nothing Then Exit Do
        If String.IsNullOrEmpty(sRawLine) Then
          'for the first line, we don't need a delimiter
          sRawLine = sRawData
        Else
          'add subsequent lines with a delimiter
          sRawLine = String.Format("{0}{1}{2}", sRawLine, ControlChars.Lf, sRawData)
        End If
      Loop Until sRawLine.EndsWith(CSVReader.csQuote)
      ' At end of data the result is Nothing.
      If String.IsNullOrWhiteSpace(sRawLine) Then
        Return Nothing
      End If
      ' Every field is expected to be quoted. The outer quotes are stripped and the text is split
      ' on quote-comma-quote, so "a","b" gives a and b.
      sRawLine = sRawLine.Substring(1, sRawLine.Length - 2)
      Dim lsFields As New List(Of String)(sRawLine.Split(New String() {CSVReader.csQuotedDelim}, StringSplitOptions.None))
      ' Doubled quotes inside a field stand for one quote character.
      For i As Integer = 0 To lsFields.Count - 1
        lsFields(i) = lsFields(i).Replace(CSVReader.csQuote & CSVReader.csQuote, CSVReader.csQuote)
      Next
      Return lsFields
    Else
      sRawData = Me.SR.ReadLine
      If sRawData Is Nothing Then
        Return Nothing
      End If
      ' An empty line gives a list holding one empty string.
      Return New List(Of String)(sRawData.Split(New String() {CSVReader.csDelim}, StringSplitOptions.None))
    End If
  End Function
End Class
End Namespace
