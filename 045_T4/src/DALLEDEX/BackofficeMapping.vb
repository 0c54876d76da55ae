' Parses a colon-separated list of key=value pairs (e exchange code, c contract code, cm clearing
' multiplier, csm clearing strike multiplier) into read-only fields, or builds the same fields
' from separate parts. Both constructors then rebuild BOCode through FormatBOMapping in a fixed
' key order. IsEmpty is cleared only when both codes are present. The shared helpers collapse or
' double ':' and '=' when converting between a display form and a parsable form.
Imports System.Runtime.CompilerServices

Namespace T4
Public Class BackofficeMapping
    Public ReadOnly BOCode As String
    Public ReadOnly IsEmpty As Boolean = True
    Public ReadOnly ExchangeCode As String
    Public ReadOnly ContractCode As String
    Public ReadOnly ClearingMultiplier As Double = 1
    Public ReadOnly ClearingStrikeMultiplier As Double = 1
    Public ReadOnly BOID As String
    ''' <summary>
    ''' Example: "c=ES:E=CME:cm=0.5" gives ExchangeCode "CME", ContractCode "ES", ClearingMultiplier
    ''' 0.5, BOCode "e=CME:c=ES:cm=0.5" and IsEmpty False. Whitespace or null input leaves every
    ''' field at its default.
    ''' </summary>
    Public Sub New(ByVal bocode As String)
        If (Not String.IsNullOrWhiteSpace(bocode)) Then
            Dim temp As String() = Split(bocode, ":")
            For i = 0 To temp.Length - 1
                Dim mapping = Split(temp(i), "=")
                Dim dTemp As Double = 0
                ' Pieces without exactly one '=' are skipped, such as "e" or "e=a=b". Keys are
                ' matched case-insensitively, unknown keys are ignored, and a repeated key
                ' overwrites the earlier value.
                If (Not mapping.Length = 2) Then
                    Continue For
                End If
                Select Case mapping(0).ToLower
                    Case "e"
                        ' The "(colon)" and "(equal)" tokens let a value carry the ':' and '='
                        ' characters that the Split calls would otherwise treat as separators.
                        ExchangeCode = Replace(Replace(mapping(1), "(colon)", ":"), "(equal)", "=")
                    Case "c"
                        ContractCode = Replace(Replace(mapping(1), "(colon)", ":"), "(equal)", "=")
                    Case "cm"
                        If (Double.TryParse(mapping(1), dTemp)) Then
                            ClearingMultiplier = dTemp
                        Else
                            ' When the number does not parse, ClearingMultiplier keeps its default
                            ' of 1.
                            Continue For
                        End If
                    Case "csm"
                        If (Double.TryParse(mapping(1), dTemp)) Then
                            ClearingStrikeMultiplier = dTemp
                        End If
                End Select
            Next
            ' BOCode is rebuilt in the order e, c, cm, csm regardless of input order, with codes
            ' trimmed and multipliers of 1 omitted.
            Me.BOCode = FormatBOMapping(ExchangeCode, ContractCode, ClearingMultiplier, ClearingStrikeMultiplier)
            If (Not String.IsNullOrEmpty(ExchangeCode) AndAlso Not String.IsNullOrEmpty(ContractCode)) Then
                IsEmpty = False
            End If
        End If
    End Sub
    Public Sub New(ByVal exchangecode As String, ByVal contractcode As String, ByVal clearingmultiplier As String, ByVal clearingstrikemultiplier As String)
        ' When either code is blank, nothing is set: BOCode stays Nothing, both multipliers stay 1
        ' and IsEmpty stays True.
        If (Not String.IsNullOrWhiteSpace(exchangecode) AndAlso Not String.IsNullOrWhiteSpace(contractcode)) Then
            ' TryParse writes 0 into the field on failure, so the field is reset to 1 afterwards.
            If Not Double.TryParse(clearingmultiplier, Me.ClearingMultiplier) Then
                Me.ClearingMultiplier = 1
            End If
            If Not Double.TryParse(clearingstrikemultiplier, Me.ClearingStrikeMultiplier) Then
                Me.ClearingStrikeMultiplier = 1
            End If
            Me.ExchangeCode = exchangecode
            Me.ContractCode = contractcode
            BOCode = FormatBOMapping(Me.ExchangeCode, Me.ContractCode, Me.ClearingMultiplier, Me.ClearingStrikeMultiplier)
            If (Not String.IsNullOrEmpty(exchangecode) AndAlso Not String.IsNullOrEmpty(contractcode)) Then
                IsEmpty = False
            End If
        End If
    End Sub

    Private Function FormatBOMapping(ByVal exchangecode As String, ByVal contractcode As String, ByVal clearingmultiplier As Double, ByVal clearingstrikemultipler As Double) As String
        Dim res = ""
        Dim sep = ""
        If (Not String.IsNullOrWhiteSpace(exchangecode)) Then
            res = String.Format("{0}{1}e={2}", res, sep, exchangecode.Trim)
            sep = ":"
        End If
        If (Not String.IsNullOrEmpty(contractcode)) Then
            res = String.Format("{0}{1}c={2}", res, sep, contractcode.Trim)
            sep = ":"
        End If
        ' A multiplier of 1 can be left out because both constructors fall back to 1 when the key
        ' is missing. Example: (CME, ES, 1, 2) gives "e=CME:c=ES:csm=2".
        If (clearingmultiplier <> 1) Then '1 is default and we can omit 1*
            res = String.Format("{0}{1}cm={2}", res, sep, clearingmultiplier)
            sep = ":"
        End If
        If (ClearingStrikeMultiplier <> 1) Then '1 is default and we can omit 1*
            res = String.Format("{0}{1}csm={2}", res, sep, ClearingStrikeMultiplier)
        End If
        Return res
    End Function


    ''' <summary>
    ''' A single pass turns each doubled separator into a single one. For example, "a::b==c" becomes
    ''' "a:b=c".
    ''' </summary>
    Public Shared Function GetParsableDisplay(ByVal value As String) As String
        Return Replace(Replace(value, "::", ":"), "==", "=")
    End Function
    Public Shared Function GetParsableValue(ByVal display As String) As String
        Dim res = display
        ' Five collapsing passes shrink runs of up to 32 identical separators to one. For example,
        ' "::::" becomes "::" and then ":". The final doubling then makes every separator exactly
        ' two characters, so "a:b" and "a::b" both give "a::b".
        For i = 0 To 4
            res = Replace(Replace(res, "::", ":"), "==", "=")
        Next
        'Now once finished duplicate every : and =
        res = Replace(Replace(res, ":", "::"), "=", "==")
        Return res
    End Function
    Public ReadOnly Property ExchangeCodeDisplay As String
        Get
            Return GetParsableDisplay(ExchangeCode)
        End Get
    End Property
    Public ReadOnly Property ContractCodeDisplay As String
        Get
            Return GetParsableDisplay(ContractCode)
        End Get
    End Property

End Class
End Namespace
