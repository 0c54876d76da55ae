' Helpers for building and reading XmlDocument trees. They write typed values as attribute text,
' read attributes and element text back with a fallback default, find nodes by XPath, copy
' attributes and children between nodes, and format, clean or escape XML text. Every SaveAttribute
' overload converts its value to a string and ends in the four-argument string overload, which is
' the only one that changes the DOM. Nullable and reference overloads skip the write when there is
' no value. The readers return the caller's default when the attribute or node is missing or when
' its text does not convert.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Linq

Namespace T4

Public Class XMLUtil

    ''' <summary>
    ''' Json.NET converts psJson to XML wrapped in a root element named psChildNodeName, and that
    ''' root is imported deep into poNode's document, because a node from another XmlDocument cannot
    ''' be appended directly. The json="true" marker lets readers tell converted JSON apart from
    ''' native XML. poNode must belong to a document, since an XmlDocument has no OwnerDocument of
    ''' its own.
    ''' </summary>
    Public Shared Sub AppendJsonChildNode(ByVal poNode As XmlNode, psJson As String, ByVal psChildNodeName As String)

        Dim oDoc As XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(psJson, psChildNodeName)
        Dim oNode As XmlNode = poNode.OwnerDocument.ImportNode(oDoc.DocumentElement, True)
        SaveAttribute(oNode, "json", "true")
        poNode.AppendChild(oNode)

    End Sub

    ''' <summary>
    ''' The typed overloads below turn the value into text with its ToString, which follows the
    ''' current culture, and pass pbAlwaysAdd False, so a value whose text is empty is not written.
    ''' Nullable overloads write nothing when HasValue is False, which leaves any existing attribute
    ''' as it was.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Long)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Long?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As ULong)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As ULong?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Integer)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Integer?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInteger)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInteger?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Short)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Short?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UShort)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UShort?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' Double and Single text follows the current culture, so 1.5 may be written as "1,5" and reads
    ''' back through GetAttribute only under the same culture.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub


    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub


    ''' <summary>
    ''' Writes "True" or "False", which the Boolean GetAttribute accepts in any letter case.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub


    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.Value.ToString, False)
        End If
    End Sub


    ''' <summary>
    ''' The "o" round-trip format keeps all seven fractional digits, marks UTC times with Z and
    ''' gives local times their offset.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date)
        SaveAttribute(poNode, psName, String.Format("{0:o}", psValue), False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, String.Format("{0:o}", psValue.Value), False)
        End If
    End Sub

    ''' <summary>
    ''' "c" is the invariant constant format: 1 day, 2 hours and 30 minutes gives "1.02:30:00", and
    ''' a negative span keeps its leading minus.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As TimeSpan)
        SaveAttribute(poNode, psName, String.Format("{0:c}", psValue), False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As TimeSpan?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, String.Format("{0:c}", psValue.Value), False)
        End If
    End Sub

    ''' <summary>
    ''' BitConverter writes dash-separated hex pairs, so {1, 171} gives "01-AB". An empty array
    ''' gives an empty string, so no attribute is written for it.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte())
        If psValue IsNot Nothing Then
            SaveAttribute(poNode, psName, BitConverter.ToString(psValue), False)
        End If
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As PercentOrNumber)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.ToString, False)
        End If
    End Sub


    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Price)
        SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub

    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Price?)
        If psValue.HasValue Then
            SaveAttribute(poNode, psName, psValue.ToString, False)
        End If
    End Sub


    ''' <summary>
    ''' Nothing is skipped here, and an empty string is skipped by the next overload, so in both
    ''' cases the node is left without the attribute.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String)
        If psValue IsNot Nothing Then
            SaveAttribute(poNode, psName, psValue, False)
        End If
    End Sub

    ''' <summary>
    ''' With pbAlwaysAdd True the attribute is written even when its value is empty.
    ''' Attributes.Append replaces an existing attribute of the same name, so saving again
    ''' overwrites the value rather than adding a duplicate. poNode must be inside a document,
    ''' because the attribute is created from its OwnerDocument.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String, pbAlwaysAdd As Boolean)
        If Not String.IsNullOrEmpty(psValue) OrElse pbAlwaysAdd Then
            Dim oAtt As XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
            oAtt.Value = psValue
            poNode.Attributes.Append(oAtt)
        End If

    End Sub

    ''' <summary>
    ''' Every GetAttribute overload returns the default for a Nothing node or a missing attribute.
    ''' The catch also turns any conversion failure into the default, so callers cannot tell bad
    ''' text from absent text.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
        Try
            If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
                Return poNode.Attributes(psName).Value
            Else
                Return psDefault
            End If
        Catch ex As Exception
            Return psDefault
        End Try
    End Function

    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal pdecDefault As Decimal) As Decimal
        Try
            If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
                Return Convert.ToDecimal(poNode.Attributes(psName).Value)
            Else
                Return pdecDefault
            End If
        Catch ex As Exception
            Return pdecDefault
        End Try
    End Function

    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal pdblDefault As Double) As Double
        Try
            If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
                Return Convert.ToDouble(poNode.Attributes(psName).Value)
            Else
                Return pdblDefault
            End If
        Catch ex As Exception
            Return pdblDefault
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToInt32 rejects text with a fraction, so "12.5" gives piDefault rather than 12 or
    ''' 13.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal piDefault As Integer) As Integer
        Try
            If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
                Return Convert.ToInt32(poNode.Attributes(psName).Value)
            Else
                Return piDefault
            End If
        Catch ex As Exception
            Return piDefault
        End Try
    End Function

    ''' <summary>
    ''' After trimming, "0" or "false" gives False and "-1" or "true" gives True, in any letter
    ''' case. Any other text goes to Convert.ToBoolean, which accepts only true or false text, so
    ''' "1" or "yes" throws there and the catch returns pbDefault.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal pbDefault As Boolean) As Boolean
        Try
            If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
                Dim value As String = poNode.Attributes(psName).Value.Trim
                If value = "0" OrElse value.ToUpper = "FALSE" Then
                    Return False
                ElseIf value = "-1" OrElse value.ToUpper = "TRUE" Then
                    Return True
                Else
                    Return Convert.ToBoolean(value)
                End If
            Else
                Return pbDefault
            End If
        Catch ex As Exception
            Return pbDefault
        End Try
    End Function

    ''' <summary>
    ''' Format the given XML document as text, basically give the string nice line breaks and indentation
    ''' </summary>
    Public Shared Function FormatXML(oDoc As XmlDocument) As String
        Return FormatXML(oDoc, False)
    End Function

    ''' <summary>
    ''' Format the given XML document as text, basically give the string nice line breaks and indentation
    ''' </summary>
    Public Shared Function FormatXML(oDoc As XmlDocument, pbNewLineOnAttributes As Boolean) As String
        ' The writer indents and leaves out the XML declaration. Close in the Finally block
        ' flushes the writer into oSB before ToString reads it. If writing fails, the unformatted
        ' OuterXml is returned instead.
        Dim oSB = New StringBuilder()

        Dim oWS = New XmlWriterSettings()
        oWS.Indent = True
        oWS.NewLineOnAttributes = pbNewLineOnAttributes
        oWS.OmitXmlDeclaration = True

        Dim oW As XmlWriter = XmlWriter.Create(oSB, oWS)
        Try
            oDoc.WriteContentTo(oW)
        Catch
            Return oDoc.OuterXml()
        Finally
            oW.Close()
        End Try
        Return oSB.ToString()
    End Function

    ''' <summary>
    ''' Format the given XML document as text, basically give the string nice line breaks and indentation
    ''' NOTE that can be slow if it has to load the string into an XML document.
    ''' </summary>
    Public Shared Function FormatXML(psXML As String) As String
        Return FormatXML(psXML, False)
    End Function

    ''' <summary>
    ''' Format the given XML document as text, basically give the string nice line breaks and indentation
    ''' NOTE that can be slow if it has to load the string into an XML document.
    ''' </summary>
    Public Shared Function FormatXML(psXML As String, pbNewLineOnAttributes As Boolean) As String
        ' A cheap check that avoids parsing text that is not XML. Text not starting with "<",
        ' including text with leading whitespace, comes back unchanged, and so does text that
        ' fails to parse. psXML must not be Nothing.
        If Not psXML.StartsWith("<") Then Return psXML

        Dim oSB = New StringBuilder()

        Dim oWS = New XmlWriterSettings()
        oWS.Indent = True
        oWS.NewLineOnAttributes = pbNewLineOnAttributes
        oWS.OmitXmlDeclaration = True

        Dim oW As XmlWriter = XmlWriter.Create(oSB, oWS)
        Dim oDoc As XmlDocument = New XmlDocument()
        Try
            oDoc.LoadXml(psXML)
            oDoc.WriteContentTo(oW)
        Catch
            Return psXML
        Finally
            oW.Close()
        End Try

        Return oSB.ToString()
    End Function

    ''' <summary>
    ''' Returns the first node selected by psXPath whose id attribute equals psID, or Nothing if
    ''' none does. The loop casts each match to XmlElement, so psXPath must select elements only.
    ''' GetAttribute gives "" for a missing id, so an empty psID matches the first element that has
    ''' no id.
    ''' </summary>
    Public Shared Function GetNodeByID(ByVal poNode As XmlNode, ByVal psXPath As String, psID As String) As XmlNode
        Dim oList As XmlNodeList = poNode.SelectNodes(psXPath)
        For Each oChild As XmlElement In oList
            If oChild.GetAttribute("id") = psID Then
                Return oChild
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the first node the XPath selects in document order, or Nothing when it selects none.
    ''' </summary>
    Public Shared Function GetNodeByName(ByVal poNode As XmlNode, ByVal psXPath As String) As XmlNode
        Dim oList As XmlNodeList = poNode.SelectNodes(psXPath)
        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            Return oList.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' InnerText joins the text of all descendants, so
    ''' &lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;c&gt;2&lt;/c&gt;&lt;/a&gt; gives "12". A missing node gives
    ''' "" here and psDefault in the next overload.
    ''' </summary>
    Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String) As String
        Dim oChild As XmlNode = poNode.SelectSingleNode(psXPath)
        If oChild Is Nothing Then
            Return ""
        Else
            Return oChild.InnerText
        End If
    End Function

    Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal psDefault As String) As String
        Dim oChild As XmlNode = poNode.SelectSingleNode(psXPath)
        If oChild Is Nothing Then
            Return psDefault
        Else
            Return oChild.InnerText
        End If
    End Function

    ''' <summary>
    ''' Integer.TryParse follows the current culture, and text such as "12.5" or "" falls back to
    ''' pDefault.
    ''' </summary>
    Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal pDefault As Integer) As Integer
        Dim oChild As XmlNode = poNode.SelectSingleNode(psXPath)
        If oChild Is Nothing Then
            Return pDefault
        Else
            Dim iRet As Integer
            If Integer.TryParse(oChild.InnerText, iRet) Then
                Return iRet
            Else
                Return pDefault
            End If
        End If
    End Function

    Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal pDefault As Double) As Double
        Dim oChild As XmlNode = poNode.SelectSingleNode(psXPath)
        If oChild Is Nothing Then
            Return pDefault
        Else
            Dim dblRet As Double
            If Double.TryParse(oChild.InnerText, dblRet) Then
                Return dblRet
            Else
                Return pDefault
            End If
        End If
    End Function


    ''' <summary>
    ''' poDoc must be the document that owns poNode, or AppendChild throws. Setting InnerText stores
    ''' the value as a text node, so characters such as &lt; are escaped when the document is
    ''' written.
    ''' </summary>
    Public Shared Function AddTextNode(poDoc As XmlDocument, ByVal poNode As XmlNode, ByVal psName As String, psText As String) As XmlNode
        Dim oChild As XmlNode = poDoc.CreateNode(XmlNodeType.Element, psName, "")
        oChild.InnerText = psText
        poNode.AppendChild(oChild)
        Return oChild
    End Function

    'http://www.w3.org/TR/xml/#charsets
    Public Shared Function StripInvalidChars(ByVal input As String) As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To input.Length - 1
            Dim code As Integer = AscW(input(i))
            If Char.IsSurrogatePair(input, i) Then
                sb.Append(input, i, 2)
                ' Moves past the low surrogate that was just appended; Next then adds its own
                ' step, so the loop continues after both halves of the pair.
                i += 1
            ElseIf code = &H9 OrElse code = &HA OrElse code = &HD OrElse (code >= &H20 AndAlso code <= &HD7FF) OrElse (code >= &HE000 AndAlso code <= &HFFFD) OrElse (code >= &H10000 AndAlso code <= &H10FFFF) Then
                sb.Append(input(i))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' This supports just a few XML encoding schemes, add more as needed.
    ''' See http://www.xml.com/pub/a/2000/05/31/xmlpuzzlers/escapedtext.csp
    ''' </summary>
    Public Shared Function Escape(input As String) As String
        ' Blank input or Nothing comes back unchanged. "&" is replaced first so that the
        ' ampersands in entities added by later replacements are not escaped again: "a<b & 'c'"
        ' becomes "a&lt;b &amp; &apos;c&apos;".
        If String.IsNullOrWhiteSpace(input) Then Return input
        Return input.Replace("&", "&amp;").Replace("""", "&quot;").Replace("'", "&apos;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' This supports just a few XML un encoding schemes, add more as needed.
    ''' </summary>
    Public Shared Function Unescape(input As String) As String
        If String.IsNullOrWhiteSpace(input) Then Return input
        ' Entities are decoded with "&amp;" last, so "&amp;lt;" becomes "&lt;" and is not decoded
        ' a second time into "<". Only these five entities are handled, and numeric character
        ' references are left as they are.
        Return input.Replace("&quot;", """").Replace("&apos;", "'").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&")
    End Function

    ''' <summary>
    ''' Goes through the string SaveAttribute overload, so attributes with empty values are not
    ''' copied and attributes of the same name on the destination are replaced.
    ''' </summary>
    Public Shared Sub CopyAttributes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)
        For Each oAttr As XmlAttribute In poSourceNode.Attributes
            SaveAttribute(poDestinationNode, oAttr.Name, oAttr.Value)
        Next
    End Sub

    ''' <summary>
    ''' A recursive deep copy that works across documents, because every node added is either
    ''' imported into or created from poDestinationNode.OwnerDocument.
    ''' </summary>
    Public Shared Sub CopyChildNodes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)
        If poSourceNode.ChildNodes IsNot Nothing Then
            For Each oChild As XmlNode In poSourceNode.ChildNodes
                ' Non-element children such as text and comments are imported as deep copies.
                If oChild.NodeType <> XmlNodeType.Element Then
                    poDestinationNode.AppendChild(poDestinationNode.OwnerDocument.ImportNode(oChild, True))
                    Continue For
                End If
                ' Each element child is recreated as an element with the same name in the destination
                ' document. Only attributes and nested children are carried over.
                Dim oDestChild As XmlNode = poDestinationNode.OwnerDocument.CreateNode(XmlNodeType.Element, oChild.Name, "")
                CopyAttributes(oChild, oDestChild)
                CopyChildNodes(oChild, oDestChild)
                poDestinationNode.AppendChild(oDestChild)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks passed in string for a '&lt;' char, and trims the string to start there.
    ''' This is to handle cases where data before the proper XML is received.
    ''' </summary>
    ''' <param name="psXML">the string to check</param>
    ''' <returns>the string to use, trimmed to starting with the '&lt;' char if found</returns>
    Public Shared Function CheckXML(ByVal psXML As String) As String
        ' Text before the first "<" is dropped and logged as a warning, so "junk<a/>" gives
        ' "<a/>". When "<" is already first (index 0) or is missing (-1), the input is returned as
        ' it is, and Nothing or an empty string also passes through unchanged.
        Dim sOut As String = psXML
        If Not String.IsNullOrEmpty(sOut) Then
            Dim iBegin As Integer = psXML.IndexOf("<"c)
            If iBegin > 0 Then
                Tracing.WarnTrace("MDGDriver::CheckXML Trimming [{0}] from XML", sOut.Substring(0, iBegin))
                sOut = sOut.Substring(iBegin)
            End If
        End If
        Return sOut
    End Function

End Class

End Namespace
