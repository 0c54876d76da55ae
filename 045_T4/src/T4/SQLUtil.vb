' Builds SQL Server literal text for dates, times and GUID strings, using the bare keyword NULL
' for empty values. It also clamps dates into SQL Server's datetime range.
Namespace T4
  Public Class SQLUtil

    ' Format a date into the correct SQL SERVER format
    Public Shared Function FormatSQLDateTime(ByVal pdDate As Date) As String

      ' Zero ticks is the default Date, which is treated as no value. The month abbreviation comes
      ' from the current culture.
      If pdDate.Ticks <= 0 Then
        Return "NULL"
      Else
        Return String.Format("'{0:dd MMM yyyy HH:mm:ss.fff}'", pdDate)
      End If

    End Function

    ' Format a time into the correct SQL SERVER format
    Public Shared Function FormatSQLTime(ByVal pdDate As Date) As String

      If pdDate.Ticks <= 0 Then
        Return "NULL"
      Else
        Return String.Format("'{0:HH:mm:ss}'", pdDate)
      End If

    End Function

    ' Format a GUID
    Public Shared Function FormatSQLGuid(ByVal psGUID As String) As String

      ' A Nothing string compares equal to "" in VB, so it also yields NULL. Embedded quotes are
      ' doubled so the value stays a single literal.
      If psGUID = "" Then
        Return "NULL"
      Else
        Return String.Format("'{0}'", psGUID.Replace("'", "''"))
      End If

    End Function

    ''' <summary>
    ''' Example: Date.MinValue becomes 1/1/1753 00:00, and in-range dates come back unchanged.
    ''' </summary>
    Public Shared Function ValidateDateRange(ByVal pdDate As Date) As Date
      If pdDate < #1/1/1753 12:00:00 AM# Then
        Return #1/1/1753 12:00:00 AM#
      ElseIf pdDate > #12/31/9999 11:59:59 PM# Then
        Return #12/31/9999 11:59:59 PM#
      End If
      Return pdDate
    End Function

    ''' <summary>
    ''' Nothing passes through, so a null date stays null.
    ''' </summary>
    Public Shared Function ValidateDateRange(ByVal pdDate As Date?) As Date?
      If pdDate IsNot Nothing Then
        Return ValidateDateRange(pdDate.Value)
      End If
      Return pdDate
    End Function

  End Class
End Namespace
