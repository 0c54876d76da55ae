' Shared, stateless helpers for building and reading System.Xml documents. Writing goes through
' the SaveAttribute overloads, which turn each typed value into text and pass it to the
' four-argument string overload that creates and appends the attribute; the nullable and reference
' overloads write nothing when there is no value. The GetAttribute and GetNodeInnerText overloads
' read values back and return the caller's default when the node or attribute is missing or
' parsing fails, so a value skipped on write reads back as the default. The remaining methods find
' nodes by XPath, pretty-print XML, clean or escape text, copy attributes and subtrees between
' nodes, and import JSON as XML.
Imports System.Xml
Imports System.Text
Imports System.IO

Namespace T4
    Public Class XMLUtil
        ''' <summary>
        ''' Appends a child XML node to an existing node based on
        ''' JSON
        ''' </summary>
        ''' <param name="poNode">
        ''' The parent node that will contain the new node.
        ''' </param>
        ''' <param name="psJson">
        ''' The JSON string that you are converting to XML.
        ''' </param>
        ''' <param name="psChildNodeName">
        ''' The name of the new child node to insert.
        ''' </param>
        ''' <remarks></remarks>
        Public Shared Sub AppendJsonChildNode(ByVal poNode As System.Xml.XmlNode, ByVal psJson As String, ByVal psChildNodeName As String)
            ' Newtonsoft.Json builds a separate XmlDocument whose root element is named
            ' psChildNodeName and holds the converted JSON content.
            Dim loXmlDoc As System.Xml.XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(psJson, psChildNodeName)
            ' The new element belongs to another document, and appending a node from a foreign
            ' document throws, so it is first deep-copied into poNode's document; poNode must
            ' therefore sit inside a document, because an XmlDocument's own OwnerDocument is
            ' Nothing.
            Dim loNode As System.Xml.XmlNode = poNode.OwnerDocument.ImportNode(loXmlDoc.DocumentElement, True)
            SaveAttribute(loNode, "json", "true")
            poNode.AppendChild(loNode)
        End Sub
        ''' <summary>
        ''' The numeric overloads convert with ToString and call the core overload with pbAlwaysAdd
        ''' False; this text is never empty, so the attribute is always written, and 0 gives "0".
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Long)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        ''' <summary>
        ''' The nullable overloads write nothing when the value is Nothing, so a later GetAttribute
        ''' for that name returns the caller's default.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Long?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As ULong)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As ULong?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Integer)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Integer?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInteger)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInteger?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Short)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Short?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UShort)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        <CLSCompliant(False)>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UShort?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        ''' <summary>
        ''' Double, Single and Decimal text follows the current culture, so 1.5 is written as "1,5"
        ''' where a comma is the decimal separator; the Decimal GetAttribute also parses with the
        ''' current culture.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        ''' <summary>
        ''' This writes "True" or "False", and the Boolean GetAttribute recognizes both in any case.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.Value.ToString(), False)
            End If
        End Sub
        ''' <summary>
        ''' The "o" round-trip format keeps ticks to seven fractional digits and marks UTC or local
        ''' time, so the text parses back to the same value.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As DateTime)
            XMLUtil.SaveAttribute(poNode, psName, String.Format("{0:o}", psValue), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As DateTime?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, String.Format("{0:o}", psValue.Value), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As TimeSpan)
            ' The "c" format is culture-invariant, so 90 minutes becomes "01:30:00" and 1 day 2
            ' hours becomes "1.02:00:00".
            XMLUtil.SaveAttribute(poNode, psName, String.Format("{0:c}", psValue), False)
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As TimeSpan?)
            ' For a nullable, comparing with Nothing is the same test as HasValue.
            If (Not psValue Is Nothing) Then
                XMLUtil.SaveAttribute(poNode, psName, String.Format("{0:c}", psValue.Value), False)
            End If
        End Sub
        ''' <summary>
        ''' BitConverter writes each byte as two hex digits joined by hyphens, so {1, 171} becomes
        ''' "01-AB"; an empty array gives an empty string, which the core overload then skips.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte())
            If (Not psValue Is Nothing) Then
                XMLUtil.SaveAttribute(poNode, psName, BitConverter.ToString(psValue), False)
            End If
        End Sub
        ''' <summary>
        ''' The text comes from PercentOrNumber's own ToString, and nothing is written when it
        ''' reports no value.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As PercentOrNumber)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
            End If
        End Sub
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Price)
            XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
        End Sub
        ''' <summary>
        ''' On a Price? that has a value, ToString returns the underlying Price's text.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Price?)
            If (psValue.HasValue) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue.ToString(), False)
            End If
        End Sub
        ''' <summary>
        ''' Nothing is skipped here and an empty string is skipped by the core overload, so only
        ''' non-empty text produces an attribute through this path.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String)
            If (Not psValue Is Nothing) Then
                XMLUtil.SaveAttribute(poNode, psName, psValue, False)
            End If
        End Sub

        ''' <summary>
        ''' Every other SaveAttribute ends here. An empty or Nothing value is skipped unless
        ''' pbAlwaysAdd is True. XmlAttributeCollection.Append removes an existing attribute of the
        ''' same name before adding the new one, so saving a name twice keeps only the later value.
        ''' poNode must be an element inside a document.
        ''' </summary>
        Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String, ByVal pbAlwaysAdd As Boolean)
            If Not String.IsNullOrEmpty(psValue) OrElse pbAlwaysAdd Then
                Dim loAtt As System.Xml.XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
                loAtt.Value = psValue
                poNode.Attributes.Append(loAtt)
            End If
        End Sub

        ''' <summary>
        ''' An attribute that exists but is empty returns "", not the default; the default stands in
        ''' only for a missing node or attribute, or for any exception, which is swallowed.
        ''' </summary>
        Public Overloads Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
            Try
                If (Not poNode Is Nothing AndAlso Not poNode.Attributes(psName) Is Nothing) Then
                    Return poNode.Attributes(psName).Value
                Else
                    Return psDefault
                End If
            Catch ex As Exception
                Return psDefault
            End Try
        End Function

        ''' <summary>
        ''' Convert.ToDecimal parses with the current culture, and empty or non-numeric text such as
        ''' "abc" throws, so the catch returns the default.
        ''' </summary>
        Public Overloads Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal pdecDefault As Decimal) As Decimal
            Try
                If (Not poNode Is Nothing AndAlso Not poNode.Attributes(psName) Is Nothing) Then
                    Return Convert.ToDecimal(poNode.Attributes(psName).Value)
                Else
                    Return pdecDefault
                End If
            Catch ex As Exception
                Return pdecDefault
            End Try
        End Function

        ''' <summary>
        ''' Text such as "12.5" or "3000000000" fails Convert.ToInt32 with a format or overflow
        ''' error, so the default is returned.
        ''' </summary>
        Public Overloads Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal piDefault As Integer) As Integer
            Try
                If (Not poNode Is Nothing AndAlso Not poNode.Attributes(psName) Is Nothing) Then
                    Return Convert.ToInt32(poNode.Attributes(psName).Value)
                Else
                    Return piDefault
                End If
            Catch ex As Exception
                Return piDefault
            End Try
        End Function

        ''' <summary>
        ''' After trimming, 0, -1, true and false are accepted in any case, so " TRUE " gives True.
        ''' Anything else goes to Convert.ToBoolean, which accepts only true or false text, so "1"
        ''' or "yes" throws and returns the default rather than True.
        ''' </summary>
        Public Overloads Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal pbDefault As Boolean) As Boolean
            Try
                If (Not poNode Is Nothing AndAlso Not poNode.Attributes(psName) Is Nothing) Then
                    Dim lsValue As String = poNode.Attributes(psName).Value.Trim()
                    If lsValue = "0" OrElse lsValue.ToUpper = "FALSE" Then
                        Return False
                    ElseIf lsValue = "-1" OrElse lsValue.ToUpper = "TRUE" Then
                        Return True
                    Else
                        Return Convert.ToBoolean(lsValue)
                    End If
                Else
                    Return pbDefault
                End If
            Catch ex As Exception
                Return pbDefault
            End Try
        End Function

#Region "Format XML String (add line breaks and tabs)"
        Public Shared Function FormatXML(ByVal psXML As String) As String
            Return XMLUtil.FormatXML(psXML, False)
        End Function

        ''' <summary>
        ''' The XML is re-parsed and rewritten with indentation and without an XML declaration; when
        ''' pbNewLineOnAttributes is True, each attribute goes on its own line.
        ''' </summary>
        Public Shared Function FormatXML(ByVal psXML As String, ByVal pbNewLineOnAttributes As Boolean) As String
            ' Text that does not start with "<", including text with leading whitespace, is
            ' returned unchanged without parsing, and Nothing throws here.
            If (Not psXML.StartsWith("<")) Then Return psXML
            Dim loStringBuilder As StringBuilder = New StringBuilder()
            Dim loSettings As XmlWriterSettings = New XmlWriterSettings
            loSettings.Indent = True
            loSettings.NewLineOnAttributes = pbNewLineOnAttributes
            loSettings.OmitXmlDeclaration = True
            Dim loXMLWriter As XmlWriter = XmlWriter.Create(loStringBuilder, loSettings)
            Dim loXMLDoc As New XmlDocument()
            ' Malformed XML is returned exactly as it was passed in. Finally closes the writer on
            ' both paths, and closing flushes its buffered output into the StringBuilder; that has
            ' to happen before ToString below, or the result could be cut short.
            Try
                loXMLDoc.LoadXml(psXML)
                loXMLDoc.WriteContentTo(loXMLWriter)
            Catch ex As Exception
                Return psXML
            Finally
                loXMLWriter.Close()
            End Try

            Return loStringBuilder.ToString()
        End Function
#End Region

#Region "Get a node by ID"

        ''' <summary>
        ''' The XPath runs relative to poNode, and the first selected element in document order
        ''' whose id equals psID is returned, or Nothing. The loop variable is typed XmlElement, so
        ''' the XPath must select only elements; an attribute or text node throws an invalid cast.
        ''' GetAttribute returns "" for a missing attribute, so a psID of "" matches the first
        ''' element that has no id.
        ''' </summary>
        Public Shared Function GetNodeByID(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal psID As String) As XmlNode

            '** Loop through the nodes that match the filters, looking for the one with ID
            Dim loNodes As XmlNodeList = poNode.SelectNodes(psXPath)

            For Each loNode As XmlElement In loNodes

                If (loNode.GetAttribute("id") = psID) Then Return loNode

            Next

            Return Nothing

        End Function

#End Region

#Region "Get a node by Name"

        ''' <summary>
        ''' This returns the first node the XPath selects, in document order, or Nothing; the match
        ''' is by XPath expression rather than by element name alone, and an invalid expression
        ''' throws.
        ''' </summary>
        Public Shared Function GetNodeByName(ByVal poNode As XmlNode, ByVal psXPath As String) As XmlNode

            '** Attempt to find the element based on the XPath
            Dim loNodes As XmlNodeList = poNode.SelectNodes(psXPath)

            '** Return the first node found
            If Not loNodes Is Nothing AndAlso loNodes.Count > 0 Then
                Return loNodes(0)
            Else
                Return Nothing
            End If

        End Function
#End Region

#Region "Get a node's inner text"
        ''' <summary>
        ''' InnerText joins the text of all descendants. A missing node and an empty element both
        ''' return "", so this overload cannot tell them apart.
        ''' </summary>
        Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String) As String

            Dim loElement As XmlNode = poNode.SelectSingleNode(psXPath)

            If (loElement Is Nothing) Then
                Return ""
            Else
                Return loElement.InnerText
            End If

        End Function
        ''' <summary>
        ''' The default replaces only a missing node; an empty element still returns "".
        ''' </summary>
        Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal psDefault As String) As String

            Dim loElement As XmlNode = poNode.SelectSingleNode(psXPath)

            If (loElement Is Nothing) Then
                Return psDefault
            Else
                Return loElement.InnerText
            End If

        End Function
        ''' <summary>
        ''' Int32.TryParse uses the current culture and allows surrounding whitespace, so " 42 "
        ''' gives 42, while "12.5" or "" gives the default.
        ''' </summary>
        Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal pDefault As Integer) As Integer

            Dim loElement As XmlNode = poNode.SelectSingleNode(psXPath)

            If (loElement Is Nothing) Then
                Return pDefault
            Else
                Dim liValue As Integer
                If (Int32.TryParse(loElement.InnerText, liValue)) Then
                    Return liValue
                Else
                    Return pDefault
                End If
            End If

        End Function
        ''' <summary>
        ''' Double.TryParse accepts decimals, exponents and the current culture's thousands
        ''' separators; text it rejects, including an empty element, gives the default.
        ''' </summary>
        Public Shared Function GetNodeInnerText(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal pDefault As Double) As Double

            Dim loElement As XmlNode = poNode.SelectSingleNode(psXPath)

            If (loElement Is Nothing) Then
                Return pDefault
            Else
                Dim liValue As Double
                If (Double.TryParse(loElement.InnerText, liValue)) Then
                    Return liValue
                Else
                    Return pDefault
                End If
            End If

        End Function
#End Region

        ''' <summary>
        ''' poDoc must be the document that owns poNode, or AppendChild throws. The element is
        ''' created in no namespace. InnerText stores psText as text, so "a&lt;b" is escaped to
        ''' "a&amp;lt;b" when the document is saved.
        ''' </summary>
        Public Shared Function AddTextNode(ByVal poDoc As XmlDocument, ByVal poNode As System.Xml.XmlNode, ByVal psName As String, ByVal psText As String) As System.Xml.XmlNode
            Dim loNode As XmlNode = poDoc.CreateNode(XmlNodeType.Element, psName, "")
            loNode.InnerText = psText
            poNode.AppendChild(loNode)
            Return loNode
        End Function

#Region "XML String Cleanup"
        ''' <summary>
        ''' Keeps only characters allowed by XML 1.0, that is tab, line feed, carriage return and
        ''' the listed ranges, so "a" &amp; ChrW(1) &amp; "b" becomes "ab". A character above U+FFFF
        ''' is kept as its surrogate pair; a lone surrogate half is dropped. Passing Nothing throws.
        ''' </summary>
        Public Shared Function StripInvalidChars(ByVal input As String) As String
            Dim sBuilder As New StringBuilder
            For i As Integer = 0 To input.Length - 1
                ' The pair test runs before the range test because each half of a pair, taken
                ' alone, falls between 55295 and 57344 and would be dropped.
                If Char.IsSurrogatePair(input, i) Then
                    sBuilder.Append(input, i, 2)
                    ' Together with the loop's own step, this moves past both halves of the pair.
                    i += 1
                    Continue For
                End If
                Select Case AscW(input(i))
                    Case 9, 10, 13, 32 To 55295, 57344 To 65533, 65536 To 1114111
                        sBuilder.Append(input(i))
                End Select
            Next
            Return sBuilder.ToString
        End Function
        ''' <summary>
        ''' Null or whitespace-only input comes back unchanged. "&amp;" is replaced first so that
        ''' ampersands in entities added by later steps are not escaped again, and "&lt;" becomes
        ''' "&amp;lt;", not "&amp;amp;lt;".
        ''' </summary>
        Public Shared Function Escape(ByVal input As String) As String
            If String.IsNullOrWhiteSpace(input) Then Return input

            Return input.Replace("&", "&amp;").Replace("""", "&quot;").Replace("'", "&apos;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function
        Public Shared Function Unescape(ByVal input As String) As String
            If String.IsNullOrWhiteSpace(input) Then Return input

            ' "&amp;" is replaced last, so "&amp;lt;" becomes "&lt;" rather than "<". Only these
            ' five named entities are handled, and numeric references stay as they are.
            Return input.Replace("&quot;", """").Replace("&apos;", "'").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&")
        End Function
#End Region

#Region "Copy XML"
        ''' <summary>
        ''' Each attribute goes through the string SaveAttribute, so attributes with empty values
        ''' are not copied and a same-named attribute on the destination is replaced. The source
        ''' must be an element, because other node types have no attribute collection and the loop
        ''' would throw.
        ''' </summary>
        Public Shared Sub CopyAttributes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)
            For Each aAttribute As XmlAttribute In poSourceNode.Attributes
                SaveAttribute(poDestinationNode, aAttribute.Name, aAttribute.Value)
            Next
        End Sub
        ''' <summary>
        ''' Each element child is rebuilt as an element with the same name, attributes and children,
        ''' recursing to the full depth of the tree; text, comment and other children are imported as
        ''' deep copies. The destination must already belong to a document.
        ''' </summary>
        Public Shared Sub CopyChildNodes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)
            If (Not poSourceNode.ChildNodes Is Nothing) Then
                For Each aChild As XmlNode In poSourceNode.ChildNodes
                    If aChild.NodeType <> XmlNodeType.Element Then
                        poDestinationNode.AppendChild(poDestinationNode.OwnerDocument.ImportNode(aChild, True))
                        Continue For
                    End If
                    ' Because rebuilt elements pass through CopyAttributes, empty-valued
                    ' attributes are dropped at every depth, unlike non-element children, which
                    ' are imported whole; the recursion goes as deep as the tree.
                    Dim aNewChild As XmlNode = poDestinationNode.OwnerDocument.CreateNode(XmlNodeType.Element, aChild.Name, "")
                    CopyAttributes(aChild, aNewChild)
                    CopyChildNodes(aChild, aNewChild)
                    poDestinationNode.AppendChild(aNewChild)
                Next
            End If
        End Sub
#End Region

#Region " XML String cleanup"
        ''' <summary>
        ''' Any text before the first "&lt;" is dropped and logged through Tracing.WarnTrace, so
        ''' "OK&lt;a/&gt;" becomes "&lt;a/&gt;". Input that starts with "&lt;", input with no "&lt;"
        ''' (IndexOf gives -1) and Nothing or empty input are returned as they are.
        ''' </summary>
        Public Shared Function CheckXML(ByVal psXML As String) As String
            Dim lsXML As String = psXML

            If (Not String.IsNullOrEmpty(lsXML)) Then
                '** Trim off characters before the first occurance of <
                Dim liIndex As Integer = lsXML.IndexOf("<"c)
                If (liIndex > 0) Then
                    Tracing.WarnTrace("MDGDriver::CheckXML Trimming [{0}] from XML", lsXML.Substring(0, liIndex))
                    lsXML = lsXML.Substring(liIndex)
                End If
            End If
            Return lsXML

        End Function
#End Region

    End Class
End Namespace
