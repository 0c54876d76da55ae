' Checks passwords against length and character-category rules, and describes those rules as text.
' CheckComplexity trims the password and tests its length. It then runs the private checks in a
' fixed order and returns the first failure message, or an empty string when all pass. The Boolean
' flag picks the strict mode, which adds the username and repeated-group checks.
' ComplexityDescription builds the rules as XML, and ComplexityDescriptionDisplay turns that XML
' into numbered plain text, so both follow the same flag and day settings. Every member is Shared
' and keeps no state.
Namespace T4
Public Class Password

  ' Assess a password to see if it meets the complexity requirements.
  ' Returns an empty string if the password passes, otherwise a message describing the failure.
  '
  ' The password must be 8 to 20 characters long (after trimming).
  ' With complexity enabled it must contain characters from all four of the following categories,
  ' must not contain three consecutive characters of the username and must not repeat a group of three characters.
  ' Without complexity it must contain characters from at least two of the categories:
  ' Uppercase letters
  ' Lowercase letters
  ' Digits
  ' Other characters (e.g. ! @ # & or %)
  Public Shared Function CheckComplexity(psPassword As String, psUsername As String, pbPwdComplexity As Boolean) As String
    ' The VB Trim function turns Nothing into an empty string, so a missing password fails the
    ' length check below. Spaces inside the password are kept and count as other characters.
    Dim sTrimmedPwd As String = Trim(psPassword)
    ' Checks stop at the first failure, so a short password gets only the length message even if
    ' it also lacks categories.
    If pbPwdComplexity Then
      If sTrimmedPwd.Length() < 8 Then ' Must be >= 8
        Return ("Password must be at least 8 characters long")
      End If
      If sTrimmedPwd.Length() > 20 Then 'Must be <= 20
        Return ("Password is invalid.")
      End If
      ' Zero missing categories allowed: upper, lower, numeric and other must each appear at least
      ' once.
      If (Not CheckCategories(sTrimmedPwd, 0)) Then
        Return ("Password must contain at least 1 each of upper case letters, lower case letters, numbers and special characters")
      End If
      ' For example, user "jsmith" with password "Smith2024!x" fails because "SMI" from the
      ' username appears, compared without regard to case.
      If (Not CheckUsername(sTrimmedPwd, psUsername)) Then
        Return ("Password cannot contain 3 or more consecutive characters from the username")
      End If
      ' For example, "abcXabc1!Q" fails because "ABC" occurs twice once both are upper-cased.
      If Not CheckRepeating(sTrimmedPwd) Then
        Return ("Password cannot contain repeating groups of 3 or more consecutive characters")
      End If
    Else
      If sTrimmedPwd.Length() < 8 Then ' Must be >= 8
        Return ("Password must be at least 8 characters long")
      End If
      If sTrimmedPwd.Length() > 20 Then 'Must be <= 20
        Return ("Password is invalid.")
      End If
      ' Up to two categories may be missing. "abcdefgh" has three missing and fails, while
      ' "abcdefg1" has two missing and passes.
      If (Not CheckCategories(sTrimmedPwd, 2)) Then
        Return ("Password must contain at least 1 each of two of the following categories: upper case letters, lower case letters, numbers or special characters")
      End If
    End If

    ' An empty string is the only result that means the password passed.
    Return ("")
  End Function

  ' Generates an XML description of the password complexity requirements
  Public Shared Function ComplexityDescription(pbPwdComplexity As Boolean, piPwdExpireDays As Integer, piPwdHistoryDays As Integer) As System.Xml.XmlDocument
    ' The document is a Root element holding one Title and a series of Requirement elements. Each
    ' Requirement has one or more Description children and may have Category children, which is
    ' the shape ComplexityDescriptionDisplay reads.
    Const XmlRoot As String = "Root"

    Dim oXmlDocument As New System.Xml.XmlDocument()
    Dim oRoot As System.Xml.XmlNode = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, XmlRoot, "")
    oXmlDocument.AppendChild(oRoot)

    Dim oTitle As System.Xml.XmlNode = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Title", "")
    oTitle.InnerText = "Password Complexity Requirements"
    oRoot.AppendChild(oTitle)

    Dim oRequirement As System.Xml.XmlNode
    Dim oDescription As System.Xml.XmlNode
    Dim oCategory As System.Xml.XmlNode
    If pbPwdComplexity Then
      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must be at least 8 characters long"
      oRequirement.AppendChild(oDescription)

      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must contain characters from all of the following four categories"
      oRequirement.AppendChild(oDescription)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "English Uppercase letters (A-Z)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "English Lowercase letters (a-z)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "Base 10 digits (0-9)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "Non-alpha numeric (e.g. ! @ # & or %)"
      oRequirement.AppendChild(oCategory)

      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      ' The username rule and the repeating-groups rule share one Requirement, so the display
      ' numbers them separately with no blank line between them.
      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must not contain three or more characters from the Username"
      oRequirement.AppendChild(oDescription)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must not contain repeating groups of three or more characters"
      oRequirement.AppendChild(oDescription)

    Else 'NOT pbPwdComplexity
      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must be at least 8 characters long"
      oRequirement.AppendChild(oDescription)

      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = "The password must contain characters from at least two of the following categories"
      oRequirement.AppendChild(oDescription)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "English Uppercase letters (A-Z)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "English Lowercase letters (a-z)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "Base 10 digits (0-9)"
      oRequirement.AppendChild(oCategory)

      oCategory = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Category", "")
      oCategory.InnerText = "Non-alpha numeric (e.g. ! @ # & or %)"
      oRequirement.AppendChild(oCategory)
    End If

    ' A history of zero or fewer days adds no requirement.
    If piPwdHistoryDays > 0 Then
      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = String.Format("The password must not have been used in the last {0} days", piPwdHistoryDays)
      oRequirement.AppendChild(oDescription)
    End If

    ' An expiry of 10000 days or more adds no requirement, so only values below that are
    ' described.
    If piPwdExpireDays < 10000 Then
      oRequirement = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Requirement", "")
      oRoot.AppendChild(oRequirement)

      oDescription = oXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "Description", "")
      oDescription.InnerText = String.Format("The password must be changed at least every {0} days", piPwdExpireDays)
      oRequirement.AppendChild(oDescription)
    End If

    Return oXmlDocument
  End Function

  ' Generates a text description of the password complexity requirements
  Public Shared Function ComplexityDescriptionDisplay(pbPwdComplexity As Boolean, piPwdExpireDays As Integer, piPwdHistoryDays As Integer) As String
    Try
      Dim doDescription As System.Xml.XmlDocument
      ' The text is always derived from the XML, so changes to the requirement wording belong in
      ' ComplexityDescription.
      doDescription = ComplexityDescription(pbPwdComplexity, piPwdExpireDays, piPwdHistoryDays)

      Dim sDescription As String = ""
      Dim oTitle As System.Xml.XmlNode
      Dim oRequirements As System.Xml.XmlNodeList
      Dim oDescription As System.Xml.XmlNode
      Dim oCategories As System.Xml.XmlNodeList
      Dim iCount As Integer
      Dim oRequirement As System.Xml.XmlNode

      If doDescription IsNot Nothing Then
        iCount = 1
        oTitle = doDescription.SelectSingleNode("Root/Title")
        If oTitle IsNot Nothing Then
          Dim TempVar As String = oTitle.InnerText
        End If
        ' With complexity on, history 0 and expiry 10000, the text has entries 1) for length, 2)
        ' for the four categories followed by four tab-indented lines, then 3) for the username
        ' rule and 4) for the repeating-groups rule.
        oRequirements = doDescription.SelectNodes("Root/Requirement")
        If oRequirements IsNot Nothing Then
          ' Each Description becomes one numbered entry, starting at 1.
          For Each oRequirement In oRequirements
            For Each oDescription In oRequirement.SelectNodes("Description")
              sDescription &= iCount.ToString & ") " & oDescription.InnerText
              ' Category children make the description end with ":" to
              ' introduce the tab-indented list below it. Otherwise it ends with ".".
              If oRequirement.SelectNodes("Category").Count > 0 Then
                sDescription &= ":"
              Else
                sDescription &= "."
              End If
              sDescription &= vbCrLf
              iCount += 1
            Next

            ' Categories are written after all of the requirement's descriptions, one per line and
            ' indented by a tab.
            oCategories = oRequirement.SelectNodes("Category")
            If oCategories IsNot Nothing Then
              For Each oCategory As System.Xml.XmlNode In oCategories
                sDescription &= vbTab & oCategory.InnerText & vbCrLf
              Next
            End If

            ' A blank line separates each requirement from the next.
            sDescription &= vbCrLf
          Next
        End If
      End If
      Return sDescription
    Catch ex As Exception
      ' Any failure while building or reading the XML is written to the trace, and the caller gets
      ' an empty string.
      System.Diagnostics.Trace.WriteLine("Settings::GetPasswordComplexityDescriptionDisplay Error: " & ex.ToString, "Error")
      Return ""
    End Try
  End Function

  'Returns true if the indicated category check passed, otherwise false
  Private Shared Function CheckCategories(psPassword As String, piZerosAllowed As Integer) As Boolean
    ' Each character is counted in exactly one of these four tallies.
    Dim iUpCount As Integer = 0
    Dim iLoCount As Integer = 0
    Dim iNumCount As Integer = 0
    Dim iOthCount As Integer = 0
    Dim i As Integer
    For i = 0 To psPassword.Length() - 1
      ' Select Case True takes the first case that matches. Char.IsNumber also accepts Unicode
      ' numerals beyond 0-9, and anything that is not upper, lower or numeric, including spaces
      ' and letters without case, counts as other.
      Select Case True
        Case Char.IsUpper(psPassword, i)
          iUpCount = iUpCount + 1
        Case Char.IsLower(psPassword, i)
          iLoCount = iLoCount + 1
        Case Char.IsNumber(psPassword, i)
          iNumCount = iNumCount + 1
        Case Else
          iOthCount = iOthCount + 1

      End Select
    Next i
    ' iZeros is the number of categories with no characters, from 0 to 4. The check passes when
    ' that number is no greater than piZerosAllowed.
    Dim iZeros As Integer
    iZeros = 0
    If iUpCount = 0 Then iZeros = iZeros + 1
    If iLoCount = 0 Then iZeros = iZeros + 1
    If iNumCount = 0 Then iZeros = iZeros + 1
    If iOthCount = 0 Then iZeros = iZeros + 1
    Return (iZeros <= piZerosAllowed)

  End Function

  'Returns true if the password check passed, otherwise false
  Private Shared Function CheckUsername(psPassword As String, psUsername As String) As Boolean
    ' Both strings are upper-cased so the match ignores case.
    Dim sPassword As String = psPassword.ToUpper()
    Dim sUsername As String = psUsername.ToUpper()
    Dim i As Integer
    ' Each three-character window of the username is tested. A username shorter than three
    ' characters gives an empty loop, so the check passes.
    For i = 0 To sUsername.Length() - 3
      If sPassword.IndexOf(sUsername.Substring(i, 3)) >= 0 Then
        Return (False)
      End If
    Next i
    Return (True)
  End Function

  'Returns true if the password check passed, otherwise false
  Private Shared Function CheckRepeating(psPassword As String) As Boolean
    ' Upper-casing first makes "abc" and "ABC" count as a repeat.
    Dim sPassword As String = psPassword.ToUpper()
    Dim i As Integer
    For i = 0 To sPassword.Length() - 3
      ' The search starts at i + 1 so a window never matches itself. Overlaps still count: "AAAA"
      ' fails because "AAA" at 0 is found again at 1.
      If sPassword.IndexOf(sPassword.Substring(i, 3), i + 1) >= 0 Then
        Return (False)
      End If
    Next i
    Return (True)
  End Function

End Class
End Namespace
