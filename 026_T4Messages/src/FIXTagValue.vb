' Parses a tag=value record whose pairs are separated by '|', Chr(1) or '^' into two views kept
' side by side: an ordered list of raw pair strings and a map from integer tag to value. The
' record can be rebuilt as a delimited message, with chosen tags left out. An optional XML
' dictionary maps each tag number to a name and each enumerated value to a description, and
' Translate uses it to print one readable line per pair. Setters change the list and the map
' together, and only for tags the map already holds. A separate builder collects outgoing pairs
' apart from the parsed record, and a cursor field drives First/Next iteration.
Imports System.Text
Imports System.Xml

Public Class FIXTagValue
    ''' <summary>
    ''' Holds the dictionary entry for one tag: its name in Name, and in Value a map from enumerated
    ''' value text to description, or Nothing when the field had no child nodes.
    ''' </summary>
    Public Class FIXDictionary
        Private msTagName As String
        Private mdTagValueMap As Dictionary(Of String, String)

        ''' <summary>
        ''' The index argument is never used; get and set go straight to Name, so at("x") = "y" only
        ''' sets Name to "y".
        ''' </summary>
        Default Public Property at(ByVal psTagValue As String) As String
            Get
                Try
                    Return Name
                Catch loEx As Exception
                    Return Nothing
                End Try
            End Get
            Set(ByVal value As String)
                Name = value
            End Set
        End Property
        Property Name As String
            Set(ByVal value As String)
                msTagName = value
            End Set
            Get
                Return msTagName
            End Get
        End Property
        Property Value As Dictionary(Of String, String)
            Set(value As Dictionary(Of String, String))
                mdTagValueMap = value
            End Set
            Get
                Return mdTagValueMap
            End Get
        End Property
    End Class

    Const mcTagValuePairDelimiter As Char = "|"c
    Const mcTagValueDelimiter As Char = "="c

    ''' <summary>
    ''' Output pieces used by Translate, so a tag 8 with name N, value V and description D is
    ''' printed as "[N] 8 = V (D)".
    ''' </summary>
    Const msTagNameOpen As String = "["
    Const msTagNameClose As String = "] "
    Const msTagValueOpen As String = " ("
    Const msTagValueClose As String = ")"
    Const msTagNameValueEqual As String = " = "

    ''' <summary>
    ''' With this default, LoadRecord still splits on ChrW(0), but a record that holds no NUL
    ''' character yields one token, so nothing is cut away.
    ''' </summary>
    Const mcDefaultBoundaryCharacter As Char = ChrW(0)

    ''' <summary>
    ''' XPath and attribute names that LoadDictionary reads from each field node and from each of
    ''' its child nodes.
    ''' </summary>
    Const msXmlSchemaPath As String = "/fix/fields/field"
    Const msXmlSchemaAttribTagNumber As String = "number"
    Const msXmlSchemaAttribTagNumberName As String = "name"
    Const msXmlSchemaAttribTagValue As String = "enum"
    Const msXmlSchemaAttribTagValueName As String = "description"

    ''' <summary>
    ''' Any of these characters ends a pair; Chr(1) is the SOH separator used in FIX messages.
    ''' </summary>
    Private mcDelimiters As Char() = New Char() {"|"c, Chr(1), "^"c}

    ''' <summary>
    ''' Cursor for FirstTagValuePair and NextTagValuePair; Clear resets it to 0.
    ''' </summary>
    Private miTagValuePairIndex As Integer
    ''' <summary>
    ''' Tag to value, filled only from pairs that contain '='; for a repeated tag the last pair
    ''' wins.
    ''' </summary>
    Private mdTagValueMap As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Raw pairs in record order, including repeats and tokens without '=', so NumberOfTags can be
    ''' larger than the map's count.
    ''' </summary>
    Private maTagValuePairs As New List(Of String)
    ''' <summary>
    ''' Loaded tag dictionary. Clear does not touch it, so it survives each LoadRecord.
    ''' </summary>
    Private mdTagValueDictionary As New Dictionary(Of Integer, FIXDictionary)
    ''' <summary>
    ''' Outgoing pairs built by TagValueDuple and TagValueDupleAdd, read back through
    ''' TagValueDuples.
    ''' </summary>
    Private moTagValuePairSegment As New StringBuilder

    Public Sub New()
    End Sub

    Public Sub New(ByVal psTagValueString As String)
        LoadRecord(psTagValueString)
    End Sub

    Public Sub New(ByVal psTagValueString As String, ByVal pcRecordBoundaryStart As Char)
        LoadRecord(psTagValueString, pcRecordBoundaryStart)
    End Sub

    ''' <summary>
    ''' The record is parsed first and the dictionary loaded afterwards; a blank file name skips
    ''' loading.
    ''' </summary>
    Public Sub New(ByVal psTagValueString As String, ByVal psDictionaryFile As String)
        'Create a class instance
        Me.New(psTagValueString)

        'Load the tag value dictionary
        If Not String.IsNullOrWhiteSpace(psDictionaryFile) Then LoadDictionary(psDictionaryFile)
    End Sub

    ''' <summary>
    ''' Copies only the pair list and the map. The dictionary, builder and cursor start empty, so
    ''' Translate on the copy returns an empty string until a dictionary is loaded.
    ''' </summary>
    Public Sub New(ByVal poTagValue As FIXTagValue)
        'Make a copy of the class information

        For Each loMap In poTagValue.mdTagValueMap
            mdTagValueMap.Add(loMap.Key, loMap.Value)
        Next
        For Each lsTagValuePair In poTagValue.maTagValuePairs
            maTagValuePairs.Add(lsTagValuePair)
        Next
    End Sub

    ''' <summary>
    ''' Tag name lookup. An unknown tag throws inside and yields Nothing, which Translate appends as
    ''' nothing, giving "[] " before the tag.
    ''' </summary>
    Default ReadOnly Property Dictionary(ByVal psTag As Integer) As String
        Get
            Try
                Return mdTagValueDictionary.Item(psTag).Name
            Catch loEx As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Description lookup. It yields Nothing when the tag is unknown, when the tag's Value map is
    ''' Nothing, or when the value is not among its enumerated entries.
    ''' </summary>
    Default ReadOnly Property Dictionary(ByVal psTag As Integer, ByVal psTagValue As String) As String
        Get
            Try
                Return mdTagValueDictionary.Item(psTag).Value(psTagValue)
            Catch loEx As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property DictionaryEntries() As Integer
        Get
            Return mdTagValueDictionary.Count
        End Get
    End Property

    ReadOnly Property isDictionaryAvailable() As Boolean
        Get
            If Me.DictionaryEntries > 0 Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' With pbXML True the argument is XML text; otherwise it is passed to XmlDocument.Load as a
    ''' file path or URI. Errors are written to Trace and not rethrown.
    ''' </summary>
    Public Sub LoadDictionary(ByVal psDictionaryFile As String, Optional ByVal pbXML As Boolean = False)
        Try
            Dim loXmlDocument As New XmlDocument
            If pbXML Then loXmlDocument.LoadXml(psDictionaryFile) Else loXmlDocument.Load(psDictionaryFile)

            Dim loXmlNodeList As XmlNodeList = loXmlDocument.SelectNodes(msXmlSchemaPath)
            ' Clearing happens only after the document loads and is queried, so a bad file keeps
            ' the old dictionary. A failure inside the loop, such as a missing attribute or a
            ' non-numeric number, leaves the fields read so far in place.
            mdTagValueDictionary.Clear()
            For Each loField As XmlNode In loXmlNodeList
                Dim liTag As Integer = Convert.ToInt32(loField.Attributes.GetNamedItem(msXmlSchemaAttribTagNumber).Value)
                Dim loDictionary As New FIXDictionary
                loDictionary.at(liTag.ToString) = loField.Attributes.GetNamedItem(msXmlSchemaAttribTagNumberName).Value
                If loField.ChildNodes.Count > 0 Then
                    Dim ldValueDictionary As New Dictionary(Of String, String)
                    For Each loChildNode As XmlNode In loField.ChildNodes
                        ' Item assignment lets a repeated enum value overwrite the earlier
                        ' description instead of throwing.
                        ldValueDictionary.Item(loChildNode.Attributes.GetNamedItem(msXmlSchemaAttribTagValue).Value) = loChildNode.Attributes.GetNamedItem(msXmlSchemaAttribTagValueName).Value
                    Next
                    loDictionary.Value = ldValueDictionary
                Else
                    loDictionary.Value = Nothing
                End If
                ' A repeated field number replaces the earlier entry.
                mdTagValueDictionary.Item(liTag) = loDictionary
            Next
        Catch loEx As Exception
            Trace.Write("FIXTagValue::LoadDictionary - Error: " & loEx.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the parsed record, the outgoing builder and the cursor, but keeps the dictionary.
    ''' </summary>
    Public Sub Clear()
        mdTagValueMap.Clear()
        maTagValuePairs.Clear()
        moTagValuePairSegment.Clear()
        miTagValuePairIndex = 0
    End Sub

    ''' <summary>
    ''' Rebuilds the current record with '|' and passes False so the instance is not parsed again.
    ''' Returns Nothing when the map is empty, even if the list holds tokens without '='.
    ''' </summary>
    Public Function Translate() As String
        Dim sResponse As String = Nothing

        If mdTagValueMap.Count > 0 Then Return Translate(Message(Nothing, mcTagValuePairDelimiter), False)
        Return sResponse
    End Function

    ''' <summary>
    ''' Returns an empty string when no dictionary is loaded or the record is blank, and Nothing
    ''' when an exception occurs, such as a non-numeric tag. With the default pbReloadRecord the
    ''' instance then holds psRecord as its parsed record.
    ''' </summary>
    Public Function Translate(ByVal psRecord As String, Optional ByVal pbReloadRecord As Boolean = True) As String
        Dim sb As New StringBuilder

        If isDictionaryAvailable AndAlso Not String.IsNullOrWhiteSpace(psRecord) Then

            Try
                Dim lsTagValuePairs As String() = psRecord.Trim.Split(mcDelimiters)
                For Each lsTagValuePair In lsTagValuePairs
                    If Not String.IsNullOrWhiteSpace(lsTagValuePair) Then
                        Dim lsTagValue As String() = lsTagValuePair.Split(mcTagValueDelimiter)
                        sb.Append(msTagNameOpen)
                        If lsTagValue.Length < 2 Then
                            Dim lsTagNameOpen As String = ControlChars.NewLine & "["
                            ' A token with no '=' is folded back onto the previous line. The "["
                            ' just appended and the newline before it (three characters, since
                            ' NewLine is CR LF) are replaced by "|" and the token, and a fresh
                            ' line is started. Example: "...= a" + CRLF + "[" with token "b"
                            ' becomes "...= a|b" + CRLF. As the first token, the start index is
                            ' negative, so the Replace throws and Nothing is returned.
                            sb.Replace(lsTagNameOpen, mcTagValuePairDelimiter & lsTagValue(0), sb.Length - lsTagNameOpen.Length, lsTagNameOpen.Length)
                            sb.Append(ControlChars.NewLine)
                        Else
                            sb.Append(Dictionary(Convert.ToInt32(lsTagValue(0))))
                            sb.Append(msTagNameClose)
                            sb.Append(lsTagValue(0))
                            sb.Append(msTagNameValueEqual)

                            Dim lsTagValueString As String = Nothing
                            ' A value that itself holds '=' was split further, so the parts are
                            ' joined again: "58=a=b" gives "a=b". LoadRecord instead keeps only
                            ' "a".
                            If lsTagValue.Length > 2 Then
                                For liIndex As Integer = 1 To lsTagValue.Length - 1
                                    If liIndex > 1 Then lsTagValueString = lsTagValueString & mcTagValueDelimiter
                                    lsTagValueString = lsTagValueString & lsTagValue(liIndex)
                                Next
                            Else
                                lsTagValueString = lsTagValue(1)
                            End If

                            sb.Append(lsTagValueString)

                            ' The description is looked up with the whole rejoined value; a blank
                            ' result leaves out the parentheses.
                            Dim lsTagValueDictionary As String = Dictionary(Convert.ToInt32(lsTagValue(0)), lsTagValueString)
                            If Not String.IsNullOrWhiteSpace(lsTagValueDictionary) Then
                                sb.Append(msTagValueOpen)
                                sb.Append(lsTagValueDictionary)
                                sb.Append(msTagValueClose)
                            End If
                            sb.Append(ControlChars.NewLine)
                        End If
                    End If
                Next
                If pbReloadRecord Then LoadRecord(psRecord)
            Catch loEx As Exception
                Trace.Write("FIXTagValue::Translate - Error: " & loEx.ToString)
                Return Nothing
            End Try
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Example: "xx{8=A|9=B}yy" with start '{' and end '}' becomes "8=A|9=B". The start step keeps
    ''' the text between the first and second start characters, and the end step keeps the text
    ''' before the first end character.
    ''' </summary>
    Public Sub LoadRecord(ByVal psTagValueString As String, Optional ByVal pcRecordBoundaryStart As Char = mcDefaultBoundaryCharacter, Optional pcRecordBoundaryEnd As Char = mcDefaultBoundaryCharacter)
        Try
            Me.Clear()
            If Not String.IsNullOrWhiteSpace(psTagValueString) Then
                Dim lsBoundaryTokens As String()
                ' A whitespace start character turns this step off, because the Char is tested as
                ' a one-character string; the end check below works the same way.
                If Not String.IsNullOrWhiteSpace(pcRecordBoundaryStart) Then
                    lsBoundaryTokens = psTagValueString.Split(pcRecordBoundaryStart)
                    If lsBoundaryTokens.Length > 1 Then psTagValueString = lsBoundaryTokens(1).Trim
                End If
                If Not String.IsNullOrWhiteSpace(pcRecordBoundaryEnd) Then
                    lsBoundaryTokens = psTagValueString.Split(pcRecordBoundaryEnd)
                    If lsBoundaryTokens.Length > 1 Then psTagValueString = lsBoundaryTokens(0).Trim
                End If

                Dim lsTagValuePairs As String() = psTagValueString.Trim.Split(mcDelimiters)
                For Each lsTagValuePair In lsTagValuePairs
                    If Not String.IsNullOrWhiteSpace(lsTagValuePair) Then maTagValuePairs.Add(lsTagValuePair)
                Next
                ' Tokens without '=' stay in the list but not in the map. The mapped value is the
                ' part between the first and second '='. A non-numeric tag throws and sends
                ' control to the Catch.
                For Each lsTagValuePair In maTagValuePairs
                    Dim lsTagValue As String() = lsTagValuePair.Trim.Split(mcTagValueDelimiter)
                    If lsTagValue.Length > 1 Then
                        mdTagValueMap.Item(Convert.ToInt32(lsTagValue(0))) = lsTagValue(1)
                    End If
                Next
            End If
        Catch loEx As Exception
            ' Both collections are emptied so that pairs added before the failure do not stay in
            ' one view without the other.
            mdTagValueMap.Clear()
            maTagValuePairs.Clear()
            Trace.Write("FIXTagValue::FIXTagValue - Error: " & loEx.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing string gives a Nothing instance; any other string is parsed with no dictionary
    ''' loaded.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal psRecord As String) As FIXTagValue
        Return If(psRecord Is Nothing, Nothing, New FIXTagValue(psRecord))
    End Operator

    ''' <summary>
    ''' Same as TagValue, under a second name.
    ''' </summary>
    Property FIXTagValue(ByVal psTagValue As Integer) As String
        Get
            Try
                Return TagValue(psTagValue)
            Catch loEx As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            TagValue(psTagValue) = value
        End Set
    End Property

    ReadOnly Property NumberOfTags() As Integer
        Get
            Return maTagValuePairs.Count
        End Get
    End Property

    ''' <summary>
    ''' Get returns Nothing for a tag not in the map. Set only changes tags already present and
    ''' never adds one. It rewrites the first list entry with that tag as "tag=value"; with repeated
    ''' tags the map had held the last value.
    ''' </summary>
    Property TagValue(ByVal psTag As Integer) As String
        Get
            Try
                Return mdTagValueMap.Item(psTag)
            Catch loEx As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            If mdTagValueMap.ContainsKey(psTag) Then

                For liIndex As Integer = 0 To maTagValuePairs.Count - 1
                    Dim lsTagValue As String() = maTagValuePairs(liIndex).Split(mcTagValueDelimiter)
                    If Convert.ToInt32(lsTagValue(0)) = psTag Then
                        maTagValuePairs.Item(liIndex) = psTag.ToString & mcTagValueDelimiter & value
                        Exit For
                    End If
                Next
                mdTagValueMap.Item(psTag) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list itself, so changes made through it do not reach the map.
    ''' </summary>
    ReadOnly Property TagValuePairs As List(Of String)
        Get
            Return maTagValuePairs
        End Get
    End Property

    ''' <summary>
    ''' By default the last character, the trailing separator, is cut off: after TagValueDuple("35",
    ''' "D") the builder holds "35=D|" and this returns "35=D". A builder of one character is
    ''' returned as it is.
    ''' </summary>
    ReadOnly Property TagValueDuples(Optional ByVal pbNoEndSeparator As Boolean = True) As String
        Get
            If pbNoEndSeparator AndAlso moTagValuePairSegment.Length > 1 Then
                Return moTagValuePairSegment.ToString.Substring(0, moTagValuePairSegment.Length - 1)
            Else
                Return moTagValuePairSegment.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' An index outside the list gives Nothing on get; on set it is ignored without notice.
    ''' </summary>
    Property TagValuePair(ByVal piTagIndex As Integer) As String
        Get
            If maTagValuePairs.Count > 0 AndAlso piTagIndex > -1 AndAlso piTagIndex < maTagValuePairs.Count Then
                Return maTagValuePairs(piTagIndex)
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            If maTagValuePairs.Count > 0 AndAlso piTagIndex > -1 AndAlso piTagIndex < maTagValuePairs.Count Then SaveTagValuePair(value, piTagIndex)
        End Set
    End Property

    ''' <summary>
    ''' Unlike TagValueDuple, it appends nothing and returns False when the name or value is Nothing
    ''' or empty. pcTagValueDelimiter is the separator written after the value.
    ''' </summary>
    Public Function TagValueDupleAdd(ByVal psTagName As String, ByVal psTagValue As String, Optional ByVal pcTagValueDelimiter As Char = mcTagValuePairDelimiter) As Boolean
        If Not String.IsNullOrEmpty(psTagName) AndAlso Not String.IsNullOrEmpty(psTagValue) Then
            moTagValuePairSegment.Append(psTagName)
            moTagValuePairSegment.Append(mcTagValueDelimiter)
            moTagValuePairSegment.Append(psTagValue)
            moTagValuePairSegment.Append(pcTagValueDelimiter)
            Return True
        End If
        Return False
    End Function

    Public Sub TagValueDuple(ByVal psTagName As String, ByVal psTagValue As String, Optional ByVal pcTagValueDelimiter As Char = mcTagValuePairDelimiter)
        moTagValuePairSegment.Append(psTagName)
        moTagValuePairSegment.Append(mcTagValueDelimiter)
        moTagValuePairSegment.Append(psTagValue)
        moTagValuePairSegment.Append(pcTagValueDelimiter)
    End Sub

    ''' <summary>
    ''' Resets the cursor to 0 so that NextTagValuePair reads from the second pair on. Without it,
    ''' the cursor left by Clear or LoadRecord is also 0.
    ''' </summary>
    Property FirstTagValuePair() As String
        Get
            miTagValuePairIndex = 0
            Return TagValuePair(0)
        End Get
        Set(ByVal value As String)
            miTagValuePairIndex = 0
            TagValuePair(0) = value
        End Set
    End Property

    ''' <summary>
    ''' Past the end the increment is undone, so the cursor stays on the last pair and every further
    ''' call returns Nothing or ignores the value.
    ''' </summary>
    Property NextTagValuePair() As String
        Get
            miTagValuePairIndex += 1
            If miTagValuePairIndex < maTagValuePairs.Count Then
                Return TagValuePair(miTagValuePairIndex)
            Else
                miTagValuePairIndex -= 1
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            miTagValuePairIndex += 1
            If miTagValuePairIndex < maTagValuePairs.Count Then
                TagValuePair(miTagValuePairIndex) = value
            Else
                miTagValuePairIndex -= 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' On an empty list the index is -1, which the TagValuePair bounds check turns into Nothing or
    ''' a no-op.
    ''' </summary>
    Property LastTagValuePair() As String
        Get
            Return TagValuePair(maTagValuePairs.Count - 1)
        End Get
        Set(ByVal value As String)
            TagValuePair(maTagValuePairs.Count - 1) = value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect only when the text contains '=' and its tag is already in the map. The map gets
    ''' the part after the first '=', and the list gets the untrimmed text. The tag in the text is
    ''' not checked against the tag already at piIndex, so another tag's map entry can change. A
    ''' non-numeric tag throws to the caller.
    ''' </summary>
    Private Sub SaveTagValuePair(ByVal psValue As String, ByVal piIndex As Integer)
        If Not psValue Is Nothing Then
            Dim lsTagValuePair() As String = psValue.Trim.Split(mcTagValueDelimiter)
            If lsTagValuePair.Length > 1 AndAlso mdTagValueMap.ContainsKey(Convert.ToInt32(lsTagValuePair(0))) Then
                mdTagValueMap.Item(Convert.ToInt32(lsTagValuePair(0))) = lsTagValuePair(1)
                maTagValuePairs.Item(piIndex) = psValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each kept pair is followed by the delimiter, the last one included. Example: pairs "8=A" and
    ''' "35=D", ignore list {"8"} and delimiter '^' give "35=D^". Ignore entries are compared as
    ''' plain strings with the text before the first '='. Any exception is swallowed, and the part
    ''' built so far is returned.
    ''' </summary>
    ReadOnly Property Message(Optional ByVal psTagsIgnore() As String = Nothing, Optional ByVal pcDelimiter As Char = mcTagValuePairDelimiter) As String
        Get
            Dim loMessage As New StringBuilder
            Try
                Dim lcDelimiter As Char = mcTagValuePairDelimiter
                If pcDelimiter <> lcDelimiter Then lcDelimiter = pcDelimiter
                For Each lsTagValuePair As String In maTagValuePairs
                    If Not psTagsIgnore Is Nothing Then
                        Dim lsTagValuePairArray As String() = lsTagValuePair.Split(mcTagValueDelimiter)
                        Dim lbSkipTag As Boolean = False
                        For Each lsTagIgnore As String In psTagsIgnore
                            If lsTagIgnore = lsTagValuePairArray(0) Then
                                lbSkipTag = True
                                Exit For
                            End If
                        Next
                        If lbSkipTag Then Continue For
                    End If

                    loMessage.Append(lsTagValuePair)
                    loMessage.Append(lcDelimiter)
                Next
            Catch loEx As Exception
            End Try
            Return loMessage.ToString
        End Get
    End Property
End Class
