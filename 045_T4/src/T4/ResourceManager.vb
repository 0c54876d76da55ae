' Translates UI text by looking up a key under a source type in the selected culture, falling back
' to an embedded resource table, then to an alternate text, then to the key itself. The shared
' constructor first fills the culture map, reading the language list from a local file, then from
' the web, and always adding the default language. It then selects the thread's UI culture if it
' is in the map, or the default otherwise. Every lookup funnels into one GetResourceString
' overload, which can expand bracketed arguments through WildCardTranslation and records keys that
' needed the embedded fallback in shared concurrent maps.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports System.Xml
Imports System.Configuration
Imports System.ComponentModel

Namespace T4
Public Class ResourceManager

#Region "Properties"
    ''' <summary>
    ''' Embedded table "T4.T4Definitions" in this assembly; it is consulted only when a culture
    ''' other than the default or test culture hands the key back unchanged.
    ''' </summary>
    Private Shared moResourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager("T4.T4Definitions", System.Reflection.Assembly.GetExecutingAssembly)

    Public Const DefaultLanguage As String = "en-US"
    Private Const TestLanguage As String = "test"

    Private Const WebURL As String = "https://translations.example/lang/"

    ''' <summary>
    ''' Assigned only through the CurrentCulture setter. The Name getters below dereference it, so
    ''' they depend on the shared constructor having completed.
    ''' </summary>
    Private Shared moCurrentCulture As ResourceCulture = Nothing
    Private Shared moCultures As New ConcurrentDictionary(Of String, ResourceCulture)
    ''' <summary>
    ''' Holds every key ever reported, so each key is recorded at most once per process.
    ''' </summary>
    Private Shared AllMissingResources As New ConcurrentDictionary(Of String, MissingResource)
    ''' <summary>
    ''' Receives the same entries as AllMissingResources but is public, so callers can read or drain
    ''' it without affecting duplicate detection.
    ''' </summary>
    Public Shared NewMissingResources As New ConcurrentDictionary(Of String, MissingResource)

    ''' <summary>
    ''' Record of a key whose lookup had to fall back to the embedded table. Its key joins culture,
    ''' source type and resource name with dots.
    ''' </summary>
    Public Class MissingResource
        Public ReadOnly Culture As String
        Public ReadOnly Source As String
        Public ReadOnly ResName As String
        Public ReadOnly ResValue As String
        Public Sub New(psCulture As String, psSource As String, psResName As String, psResValue As String)
            Culture = psCulture
            Source = psSource
            ResName = psResName
            ResValue = psResValue
        End Sub
        Friend Sub New(poSource As Type, psResName As String, psResValue As String)
            Culture = CurrentCulture
            ' Turns a nested type name such as "Outer+Inner" into "Outer.Inner".
            Source = poSource.ToString.Replace("+", ".")
            ResName = psResName
            ResValue = psResValue
        End Sub
        Public Function Key() As String
            Return String.Format("{0}.{1}.{2}", Culture, Source, ResName)
        End Function
        ''' <summary>
        ''' Builds the lookup key for the current culture from the type's ToString, without the "+"
        ''' replacement.
        ''' </summary>
        Public Shared Function Key(poSource As Type, psResName As String) As String
            Return String.Format("{0}.{1}.{2}", CurrentCulture, poSource.ToString(), psResName)
        End Function
    End Class


    ''' <summary>
    ''' PopulateSupportedCultures must run first, because the selection below reads moCultures.
    ''' Example: with a UI culture of "fr-CA" that is not in the list, the lookup misses and "en-US"
    ''' is chosen. If even that is absent, the throw makes the type fail to initialize.
    ''' </summary>
    Shared Sub New()
        PopulateSupportedCultures()
        Dim oCultureInfo As CultureInfo = CultureInfo.CurrentUICulture
        Dim oCulture As ResourceCulture = Nothing
        moCultures.TryGetValue(oCultureInfo.Name, oCulture)
        If oCulture Is Nothing Then moCultures.TryGetValue(DefaultLanguage, oCulture)
        If oCulture Is Nothing Then
            Throw New Exception("Unable to select a default language!")
        End If
        ' Assigns through the property rather than the field, so the culture's translations load
        ' and the thread's UI culture is set.
        CurrentCulture = oCulture.Name
    End Sub

    Public Shared Property CurrentCulture As String
        Get
            Return moCurrentCulture.Name
        End Get
        Set(value As String)
            ' Assigning the current name does nothing, and an unregistered name is silently
            ' ignored, so the previous culture stays. Only the calling thread's CurrentUICulture
            ' is changed.
            If moCurrentCulture Is Nothing OrElse moCurrentCulture.Name <> value Then
                Dim oCultureInfo As ResourceCulture = Nothing
                If moCultures.TryGetValue(value, oCultureInfo) Then
                    oCultureInfo.LoadTranslations()
                    moCurrentCulture = oCultureInfo
                    Thread.CurrentThread.CurrentUICulture = oCultureInfo.CultureInfo
                End If
            End If
        End Set
    End Property

    Public Shared ReadOnly Property IsDefaultLanguage As Boolean
        Get
            ' Exact, case-sensitive comparison against "en-US".
            Return moCurrentCulture.Name = DefaultLanguage
        End Get
    End Property

    Public Shared ReadOnly Property IsTestLanguage As Boolean
        Get
            ' Ignores case because TestCulture reports its name as "Test" while the constant is
            ' "test".
            Return String.Equals(moCurrentCulture.Name, TestLanguage, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

#End Region

#Region "Get Resoruce"
    ''' <summary>
    ''' Each enum overload looks up the member name under the enum's own type, so all values of one
    ''' enum share one source.
    ''' </summary>
    Public Shared Function GetResourceEnumString(orderchange As OrderChange) As String
        Return GetResourceString(GetType(OrderChange), orderchange.ToString())
    End Function

    Public Shared Function GetResourceEnumString(orderlink As OrderLink) As String
        Return GetResourceString(GetType(OrderLink), orderlink.ToString())
    End Function

    Public Shared Function GetResourceEnumString(buysell As BuySell) As String
        Return GetResourceString(GetType(BuySell), buysell.ToString())
    End Function

    Public Shared Function GetResourceEnumString(ByVal orderstatus As OrderStatus) As String
        Return GetResourceString(GetType(OrderStatus), orderstatus.ToString())
    End Function

    Public Shared Function GetResourceEnumString(ByVal contracttype As ContractType) As String
        Return GetResourceString(GetType(ContractType), contracttype.ToString())
    End Function

    Public Shared Function GetResourceEnumString(ByVal mode As MarketMode) As String
        Return GetResourceString(GetType(MarketMode), mode.ToString())
    End Function

    Public Shared Function GetResourceEnumString(ByVal pricetype As PriceType) As String
        Return GetResourceString(GetType(PriceType), pricetype.ToString())
    End Function

    ''' <summary>
    ''' Passes Nothing as alternate text, so an untranslated key falls back to the key itself.
    ''' </summary>
    Public Shared Function GetResourceString(source As Type, resname As String, wildcards As Boolean, suppresswarning As Boolean) As String
        Return GetResourceString(source, resname, wildcards, suppresswarning, Nothing)
    End Function

    ''' <summary>
    ''' A culture signals "not found" by returning the key unchanged, and the code relies on that
    ''' equality. Blank or whitespace names return "" at once. Any exception is traced as a warning
    ''' and yields "", not the key.
    ''' </summary>
    Public Shared Function GetResourceString(source As Type, resname As String, wildcards As Boolean, suppresswarning As Boolean, alternatetext As String) As String
        Dim sReturn As String = ""
        Try
            If Trim(resname) = "" Then Return sReturn
            'This is recursive
            If wildcards Then
                ' WildCardTranslation calls back into this method with wildcards False, so the
                ' recursion is a single level deep.
                Dim oWildcardTranslation As WildCardTranslation = New WildCardTranslation(source, resname)
                sReturn = oWildcardTranslation.GetTranslation(suppresswarning)
            Else
                sReturn = moCurrentCulture.GetResourceString(source, resname)
                'This next part is needed to help when a resource is not found in the key file, but is in the xaml file
                If Not ResourceManager.IsDefaultLanguage AndAlso Not ResourceManager.IsTestLanguage AndAlso resname = sReturn Then
                    ' The key is escaped before the embedded lookup and the result unescaped, so
                    ' keys and values round-trip through XMLUtil's escaping.
                    sReturn = XMLUtil.Unescape(moResourceManager.GetString(XMLUtil.Escape(resname)))
                    ' Reported even when the embedded table returns nothing; ReportMissingResouce
                    ' then discards the entry because its blank text becomes "".
                    ReportMissingResouce(source, resname, sReturn)
                End If
            End If
            ' Fallback order for a blank result: the alternate text if it is non-empty, otherwise
            ' the resource name.
            If String.IsNullOrWhiteSpace(sReturn) Then
                If Not String.IsNullOrEmpty(alternatetext) Then
                    Return alternatetext
                Else
                    Return resname
                End If
            Else
                Return sReturn
            End If
        Catch e As Exception
            Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}', '{1}': {2}", source, resname, e.ToString()), "Warning")
            Return ""
        End Try
    End Function

    Public Shared Function GetResourceString(source As Type, resname As String) As String
        Return GetResourceString(source, resname, False)
    End Function

    Public Shared Function GetResourceString(source As Type, resname As String, wildcards As Boolean) As String
        Return GetResourceString(source, resname, wildcards, False, Nothing)
    End Function

    Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal alternatetext As String) As String
        Return ResourceManager.GetResourceString(source, resname, False, False, alternatetext)
    End Function

    Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal wildcards As Boolean, alternatetext As String) As String
        Return ResourceManager.GetResourceString(source, resname, wildcards, False, alternatetext)
    End Function

    Public Shared Function GetResourceString(source As Type, resname As String, format As ResourceStringFormatType, wildcards As Boolean) As String
        Return GetResourceString(source, resname, format, wildcards, Nothing)
    End Function

    ''' <summary>
    ''' Select Case True stops at the first set flag, checked in the order Ellipsis, Colon,
    ''' Parentheses, so combining Ellipsis with Colon gives only "...". Example: "Save" with Colon,
    ''' translated as "Enregistrer", returns "Enregistrer:". A blank translation returns the plain
    ''' name with no punctuation.
    ''' </summary>
    Public Shared Function GetResourceString(source As Type, resname As String, format As ResourceStringFormatType, wildcards As Boolean, alternatetext As String) As String
        Dim sReturn As String = ""
        Dim sEnding As String = ""
        Dim sBeginning As String = ""
        Try
            Select Case True
                Case (format And ResourceStringFormatType.Ellipsis) = ResourceStringFormatType.Ellipsis
                    sEnding = "..."
                Case (format And ResourceStringFormatType.Colon) = ResourceStringFormatType.Colon
                    sEnding = ":"
                Case (format And ResourceStringFormatType.Parentheses) = ResourceStringFormatType.Parentheses
                    sBeginning = "("
                    sEnding = ")"
            End Select
            ' Resolves to the (Type, String, Boolean, String) overload, so the alternate text
            ' still applies before the punctuation is added.
            sReturn = ResourceManager.GetResourceString(source, resname, wildcards, alternatetext)

            If (format And ResourceStringFormatType.PreserveAmpersand) = ResourceStringFormatType.PreserveAmpersand Then
                ' Doubles every ampersand in the translated text, so "A&B" becomes "A&&B", before
                ' the brackets or ending are added.
                sReturn = Replace(sReturn, "&", "&&")
            End If
            If Trim(sReturn) <> "" Then
                Return String.Format("{0}{1}{2}", sBeginning, sReturn, sEnding)
            Else
                Return resname
            End If
        Catch e As Exception
            Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}', '{1}': {2}", source, resname, e.ToString()), "Warning")
            ' Unlike the plain lookup, a failure here returns the resource name instead of "".
            Return resname
        End Try
    End Function

    Public Shared Function GetResourceString(source As Type, resname As String, format As ResourceStringFormatType) As String
        Return GetResourceString(source, resname, format, False, Nothing)
    End Function

    ''' <summary>
    ''' Skips text identical to the name, or equal to it once its spaces are removed. So "OrderType"
    ''' translated as "Order Type" is not reported.
    ''' </summary>
    Private Shared Sub ReportMissingResouce(source As Type, resname As String, translation As String)
        If String.IsNullOrWhiteSpace(translation) Then translation = ""
        If resname = translation OrElse resname = translation.Replace(" ", "") Then Exit Sub
        Dim skey As String = MissingResource.Key(source, resname)
        Dim oMissing As MissingResource = Nothing
        ' TryAdd ignores a key that is already present, so even if two calls pass this check
        ' together, each key is stored only once.
        If Not AllMissingResources.ContainsKey(skey) Then
            oMissing = New MissingResource(source, resname, translation)
            AllMissingResources.TryAdd(oMissing.Key(), oMissing)
            NewMissingResources.TryAdd(oMissing.Key(), oMissing)
        End If
    End Sub

    ''' <summary>
    ''' Language sources are tried in order: file, web, then an empty list. Only names that match a
    ''' CultureInfo known to the system become cultures, so an unknown list entry is dropped without
    ''' being logged. The "Ignoring" trace lists system cultures that are absent from the list. An
    ''' exception is only traced, which can leave the map partial; the constructor then throws if no
    ''' usable culture remains.
    ''' </summary>
    Private Shared Sub PopulateSupportedCultures()
        Try
            Dim oLanguages As Dictionary(Of String, String) = GetLanguagesFromFile()
            If oLanguages Is Nothing Then oLanguages = GetLanguagesFromWeb()
            If oLanguages Is Nothing Then oLanguages = New Dictionary(Of String, String)
            '** So we always have this
            If Not oLanguages.ContainsKey(DefaultLanguage) Then oLanguages.Add(DefaultLanguage, DefaultLanguage)

            Dim currentCultures = CultureInfo.GetCultures(CultureTypes.AllCultures)
            Dim aryOK As New List(Of String)
            Dim aryNotUsed As New List(Of String)
            For Each ci As CultureInfo In currentCultures
                If oLanguages.ContainsKey(ci.Name) Then
                    aryOK.Add(ci.Name)
                    Dim oResCulture As ResourceCulture = Nothing
                    Select Case ci.Name
                        Case DefaultLanguage
                            oResCulture = New DefaultCulture(ci)
                            moCultures.TryAdd(oResCulture.Name, oResCulture)
                            ' Add test for alphas
                            If IsAlpha() Then
                                ' The test culture is registered under its own name "Test",
                                ' alongside en-US, and only when IsAlpha is true.
                                oResCulture = New TestCulture(ci)
                                moCultures.TryAdd(oResCulture.Name, oResCulture)
                            End If
                        Case Else
                            oResCulture = New ResourceCulture(ci)
                            moCultures.TryAdd(oResCulture.Name, oResCulture)
                    End Select
                Else
                    aryNotUsed.Add(ci.Name)
                End If
            Next
            Trace.WriteLine("ResourceManager::PopulateSupportedCultures Added cultures: " & String.Join(", ", aryOK))
            Trace.WriteLine("ResourceManager::PopulateSupportedCultures Ignoring cultures: " & String.Join(", ", aryNotUsed))
        Catch e As Exception
            Trace.WriteLine("ResourceManager::PopulateSupportedCultures Error: " & e.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one CultureItem per registered culture, in the dictionary's enumeration order, which
    ''' the code does not fix.
    ''' </summary>
    Public Shared Function GetSupportedCultures() As Object()
        Dim oCultureItems As New ArrayList
        For Each oCulture As ResourceCulture In moCultures.Values
            oCultureItems.Add(New CultureItem(oCulture.Name, oCulture.DisplayName))
        Next
        Return oCultureItems.ToArray()
    End Function

    ''' <summary>
    ''' Strips a trailing backslash and a trailing "bin" folder, ignoring case, so "C:\App\bin\"
    ''' yields "C:\App\lang\".
    ''' </summary>
    Private Shared Function LanguagePath() As String
        Dim sFolder As String = System.AppDomain.CurrentDomain.BaseDirectory
        If Right(sFolder, 1) = "\" Then sFolder = Left(sFolder, Len(sFolder) - 1)
        If UCase(Right(sFolder, 3)) = "BIN" Then sFolder = Left(sFolder, Len(sFolder) - 3)
        If Right(sFolder, 1) = "\" Then sFolder = Left(sFolder, Len(sFolder) - 1)
        Return sFolder & "\lang\"
    End Function

    ''' <summary>
    ''' Reads the Language attribute of each child of the root element. It returns Nothing when the
    ''' file is missing, has no entries, or fails to load, and that makes the caller try the web. A
    ''' duplicate Language value makes Add throw, which also ends in Nothing.
    ''' </summary>
    Private Shared Function GetLanguagesFromFile() As Dictionary(Of String, String)
        Try
            Dim sPath As String = $"{LanguagePath()}languages.xml"
            If IO.File.Exists(sPath) Then
                Dim oDocument As New Xml.XmlDocument
                oDocument.Load(sPath)
                Dim oLanguages As New Dictionary(Of String, String)
                For Each oChild As Xml.XmlNode In oDocument.DocumentElement.ChildNodes
                    Dim sLanguage As String = XMLUtil.GetAttribute(oChild, "Language", "")
                    If Not String.IsNullOrWhiteSpace(sLanguage) Then
                        oLanguages.Add(sLanguage, sLanguage)
                    End If
                Next
                If oLanguages.Count > 0 Then
                    Return oLanguages
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine($"ResourceManager::GetLanguagesFromFile [{LanguagePath()}] Error: {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors GetLanguagesFromFile, but reads the list from the web address.
    ''' </summary>
    Private Shared Function GetLanguagesFromWeb() As Dictionary(Of String, String)
        Dim sURL As String = $"{WebURL}Languages.xml"
        Try
            Dim oStream As IO.MemoryStream = GetWebServerData(sURL)
            If oStream IsNot Nothing Then
                Dim odoc As New Xml.XmlDocument
                ' With no resolver, XmlDocument does not fetch external DTDs or entities that the
                ' downloaded document references.
                odoc.XmlResolver = Nothing
                odoc.Load(oStream)
                Dim oLanguages As New Dictionary(Of String, String)
                For Each oChild As Xml.XmlNode In odoc.DocumentElement.ChildNodes
                    Dim sLanguage As String = XMLUtil.GetAttribute(oChild, "Language", "")
                    If Not String.IsNullOrEmpty(sLanguage) Then
                        oLanguages.Add(sLanguage, sLanguage)
                    End If
                Next
                If oLanguages.Count > 0 Then
                    Return oLanguages
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine($"ResourceManager::LoadLanguageFromWeb [{sURL}] Error: {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, after tracing, when the language file is missing or invalid.
    ''' </summary>
    Friend Shared Function LoadLanguageFromFile(psName As String) As Xml.XmlDocument
        Dim sPath As String = $"{LanguagePath()}{psName}.xml"
        Try
            Dim doc As New Xml.XmlDocument
            doc.Load(sPath)
            Return doc
        Catch ex As Exception
            Trace.WriteLine($"ResourceManager::LoadLanguageFromFile [{sPath}] Error: {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the download produced no stream or the content is not valid XML.
    ''' </summary>
    Friend Shared Function LoadLanguageFromWeb(psName As String) As Xml.XmlDocument
        Dim sURL As String = $"{WebURL}{psName}.xml"
        Try
            Dim oStream As IO.MemoryStream = GetWebServerData(sURL)
            If oStream IsNot Nothing Then
                Dim odoc As New Xml.XmlDocument
                odoc.XmlResolver = Nothing
                odoc.Load(oStream)
                Return odoc
            End If
        Catch ex As Exception
            Trace.WriteLine($"ResourceManager::LoadLanguageFromWeb [{sURL}] Error: {ex}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The appended "dt" parameter carries the current tick count, so every request URL differs.
    ''' The request times out after 10000 ms. The stream is rewound to position 0 so that
    ''' XmlDocument.Load reads from the start. Any exception is traced, and the response and stream
    ''' are closed in Finally.
    ''' </summary>
    Private Shared Function GetWebServerData(psURL As String) As IO.MemoryStream
        Dim oOutput As IO.MemoryStream = Nothing
        Dim oWebResponse As Net.WebResponse = Nothing
        Dim oStreamReader As IO.Stream = Nothing
        Try
            If psURL.Contains("?") Then
                psURL &= "&"
            Else
                psURL &= "?"
            End If
            psURL &= $"dt={HighResolutionDateTime.Now.Ticks}"
            Trace.WriteLine("ResourceManager::GetWebServerData URL: [" & psURL & "]")
            Dim oWebReq As Net.WebRequest = Net.WebRequest.Create(psURL)
            oWebReq.Timeout = 10000
            oWebResponse = oWebReq.GetResponse
            oStreamReader = oWebResponse.GetResponseStream

            Dim iBuffLen As Integer = 10240

            ' A VB array bound is inclusive, so this allocates 10241 bytes, while each Read asks
            ' for at most 10240.
            Dim oBuffer(iBuffLen) As Byte
            oOutput = New IO.MemoryStream

            Do
                Dim iCount As Integer = oStreamReader.Read(oBuffer, 0, iBuffLen)
                If iCount <= 0 Then Exit Do
                oOutput.Write(oBuffer, 0, iCount)
            Loop

            Trace.WriteLine($"ResourceManager::GetWebServerData Read [{oOutput.Length}], url: {psURL}")
            oOutput.Seek(0, IO.SeekOrigin.Begin)
        Catch ex As Exception
            Trace.WriteLine("ResourceManager::GetWebServerData [" & psURL & "] Error: " & ex.ToString)
        Finally
            If oStreamReader IsNot Nothing Then
                Try
                    oStreamReader.Close()
                Catch ex As Exception     'ok to ignore
                End Try
            End If

            If oWebResponse IsNot Nothing Then
                Try
                    oWebResponse.Close()
                Catch ex As Exception        'ok to ignore
                End Try
            End If
        End Try
        Return oOutput
    End Function

    ''' <summary>
    ''' Returns True only when the "Beta" app setting equals "ALPHA", ignoring case. A missing
    ''' setting or any other value returns False.
    ''' </summary>
    Public Shared Function IsAlpha() As Boolean
        Select Case UCase(ConfigurationManager.AppSettings("Beta"))
            Case ""
                Return False
            Case "ALPHA"
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Splits a name such as "Sold [5] of [10]" into the skeleton "Sold [] of []" and the arguments
    ''' "5" and "10". It translates the skeleton and puts the arguments back. Example: the
    ''' translation "Vendu [] sur []" splits into 3 parts, matching 2 arguments, so it becomes
    ''' "Vendu [{0}] sur [{1}]" and then "Vendu [5] sur [10]".
    ''' </summary>
    Private Class WildCardTranslation
        Private mstrWildCardResName As String = ""
        Private moSource As Type

        Public Sub New(source As Type, pstrWildCardResName As String)
            mstrWildCardResName = pstrWildCardResName
            moSource = source
        End Sub

        Public ReadOnly Property WildCardResName As String
            Get
                Return mstrWildCardResName
            End Get
        End Property

        Public Function GetTranslation(Optional suppresswarning As Boolean = False) As String
            Dim sTranslation As String = ""
            Try
                Dim bFoundBrektStart As Boolean = False
                Dim sOldKeyPart As String = ""
                Dim sBuildKeyPart As String = ""
                Dim aryArguments As New ArrayList
                For Each c As Char In mstrWildCardResName
                    If c = "[" Then
                        ' A second "[" before a "]" moves the text captured so far into the
                        ' skeleton as literal text and restarts the capture. For example, "a[b[c]"
                        ' gives the skeleton "a[b[]" and the argument "c".
                        If bFoundBrektStart Then
                            sBuildKeyPart = sBuildKeyPart & sOldKeyPart
                            sOldKeyPart = ""
                        Else
                            bFoundBrektStart = True
                        End If
                    End If
                    If bFoundBrektStart Then
                        sOldKeyPart = sOldKeyPart & c
                    Else
                        sBuildKeyPart = sBuildKeyPart & c
                    End If
                    If c = "]" Then
                        If bFoundBrektStart = True Then
                            bFoundBrektStart = False
                            ' Drops the enclosing brackets: "[10]" becomes "10", and "[]" becomes
                            ' an empty argument. Both branches below add the same text.
                            Dim sTmp As String = Mid(sOldKeyPart, 2, sOldKeyPart.Length - 2)
                            If IsNumeric(sTmp) Then
                                aryArguments.Add(sTmp)
                            Else
                                aryArguments.Add(sTmp)
                            End If
                            sBuildKeyPart = sBuildKeyPart & "[]"
                            sOldKeyPart = ""
                        End If
                    End If
                Next

                ' An unclosed "[" is kept as literal text, so "x [y" becomes the skeleton "x [y"
                ' with no arguments.
                If sOldKeyPart <> "" Then
                    sBuildKeyPart = sBuildKeyPart & sOldKeyPart
                    sOldKeyPart = ""
                End If
                'Finished buiding the skeleton resource

                Dim sTransString As String = ResourceManager.GetResourceString(moSource, sBuildKeyPart, False, suppresswarning)
                Dim aryGetParts() As String = Split(sTransString, "[]")
                ' Arguments are put back only when the number of "[]" placeholders in the
                ' translation equals the number of arguments. Otherwise the translation is
                ' returned with its empty brackets.
                If aryArguments.Count > 0 AndAlso (aryGetParts.Length - 1) = aryArguments.Count Then
                    Dim sBuildTrans As String = ""
                    For iPart As Integer = 0 To (aryGetParts.Length - 1)
                        If iPart = (aryGetParts.Length - 1) Then
                            sBuildTrans = sBuildTrans & aryGetParts(iPart)
                        Else
                            ' Any "{" or "}" in the translated text makes String.Format throw. The
                            ' Catch below then returns the untranslated input.
                            sBuildTrans = sBuildTrans & aryGetParts(iPart) & "[{" & iPart & "}]"
                        End If
                    Next
                    Dim aryArgs(aryArguments.Count - 1) As String
                    aryArguments.CopyTo(aryArgs)
                    sTranslation = String.Format(sBuildTrans, aryArgs)
                Else
                    sTranslation = sTransString
                End If
            Catch ex As Exception
                ' On any error, the original wildcard name is returned unchanged.
                sTranslation = mstrWildCardResName
                Trace.WriteLine("WildCardTranslation::Translate Error: " & ex.ToString, "Warning")
            End Try
            Return sTranslation
        End Function
    End Class

End Class

''' <summary>
''' Has no translations and answers "&lt;r&gt;" for every key, so every translated string is shown
''' as that marker. It is registered under the name "Test", which IsTestLanguage matches.
''' </summary>
Class TestCulture
    Inherits ResourceCulture

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Test"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "(Test)"
        End Get
    End Property

    Sub New(poCultureInfo As CultureInfo)
        MyBase.New(poCultureInfo)
    End Sub

    Public Overrides Sub LoadTranslations()
    End Sub

    Public Overrides Function GetResourceString(source As Type, resname As String) As String
        Return "<r>"
    End Function

End Class

''' <summary>
''' Pairs an integer value with a key that is translated again on every read, so the text follows
''' later culture changes. ToString returns the same text as TranslatedKey.
''' </summary>
Public Class TranslatedKeyValue
    Dim msKey As String
    Dim miValue As Integer
    Dim moSource As Type
    Sub New(pstrKey As String, piValue As Integer, poSource As Type)
        msKey = pstrKey
        miValue = piValue
        moSource = poSource
    End Sub
    ReadOnly Property Value As Integer
        Get
            Return miValue
        End Get
    End Property

    ReadOnly Property Key As String
        Get
            Return msKey
        End Get
    End Property

    ReadOnly Property TranslatedKey As String
        Get
            Return ResourceManager.GetResourceString(moSource, msKey)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ResourceManager.GetResourceString(moSource, msKey)
    End Function
End Class
End Namespace
