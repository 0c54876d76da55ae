''' <summary>
''' Holds one outright instrument's standing data as string fields plus a repeating list of security
''' identifiers, and converts it to and from the base class's tag=value wire form and to XML.
''' Parsing runs through the base class, which resets the fields with InitMessageData and passes
''' each numbered tag to ParseTag here. BuildMessageBytes writes the same tag numbers back, after
''' the base tag 0. The identifier list is rebuilt only from the order of tags 11 and 12, so the
''' count written as tag 10 is never read back.
''' </summary>
Public Class MsgLiffeXDPOutrightStandingData
    Inherits MsgLiffeXDPRealTimeBase

	' Message Parameters
Public SourceTime As String
Public SymbolIndex As String
Public ExchangeCode As String
Public ProductCode As String
Public ExpiryDate As String
Public ExercisePrice As String
Public LotSize As String
Public ContractType As String
Public OptionType As String
	''' <summary>
	''' Filled by ParseTag, one entry per tag 11, and replaced with an empty list each time
	''' InitMessageData runs.
	''' </summary>
	Public SecurityIDs As List(Of SecurityID)
    Public Class SecurityID

        Public SecurityIDSource As String
        Public SecurityID As String

    End Class

    ''' <summary>
    ''' Used when composing a message to send: the base class supplies message version 1, while the
    ''' other constructor takes the version from received data.
    ''' </summary>
    Public Sub New()

        MyBase.New(MessageType.LiffeXDPOutrightStandingData, MessageCategory.Depth)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LiffeXDPOutrightStandingData, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base reset runs first. Then every scalar is cleared and SecurityIDs gets a fresh
        ' list, so a second parse does not keep entries from an earlier one.
        Call MyBase.InitMessageData()
        Me.SourceTime = ""
        Me.SymbolIndex = ""
        Me.ExchangeCode = ""
        Me.ProductCode = ""
        Me.ExpiryDate = ""
        Me.ExercisePrice = ""
        Me.LotSize = ""
        Me.SourceTime = ""
        Me.ContractType = ""
        Me.OptionType = ""
		SecurityIDs = New List(Of SecurityID)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lsBuilder As New System.Text.StringBuilder

        ' The base prefix writes tag 0 (MsgType), so it always leads the buffer ahead of tags 1 to
        ' 12.
        lsBuilder.Append(BaseBuildMessage)

        ' Add message parameters to data buffer

AddTag(lsBuilder, "1", Me.SourceTime, pbOptional:=False)
AddTag(lsBuilder, "2", Me.SymbolIndex, pbOptional:=False)
AddTag(lsBuilder, "3", Me.ExchangeCode, pbOptional:=False)
AddTag(lsBuilder, "4", Me.ProductCode, pbOptional:=False)
AddTag(lsBuilder, "5", Me.ExpiryDate, pbOptional:=False)
AddTag(lsBuilder, "6", Me.ExercisePrice, pbOptional:=False)
AddTag(lsBuilder, "7", Me.LotSize, pbOptional:=False)
AddTag(lsBuilder, "8", Me.ContractType, pbOptional:=False)
AddTag(lsBuilder, "9", Me.OptionType, pbOptional:=False)
' Tag 10 carries the entry count as text; for example, two identifiers write "10=2". ParseTag
' ignores it, so the list length on receipt comes only from how many tag 11s arrive.
AddTag(lsBuilder, "10", CStr(Me.SecurityIDs.Count))
		' Each entry writes tag 11 then tag 12, the order ParseTag relies on. Empty values are
		' still written, for example as "11=".
		For Each Inst as SecurityID in SecurityIDs
AddTag(lsBuilder, "11", Inst.SecurityIDSource)
AddTag(lsBuilder, "12", Inst.SecurityID)
		Next

        Return System.Text.Encoding.ASCII.GetBytes(lsBuilder.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)

        Select Case piTag

Case 1 : Me.SourceTime = psValue
Case 2 : Me.SymbolIndex = psValue
Case 3 : Me.ExchangeCode = psValue
Case 4 : Me.ProductCode = psValue
Case 5 : Me.ExpiryDate = psValue
Case 6 : Me.ExercisePrice = psValue
Case 7 : Me.LotSize = psValue
Case 8 : Me.ContractType = psValue
Case 9 : Me.OptionType = psValue

' Tag 11 starts a new identifier entry. For example, 11=A, 12=X, 11=B, 12=Y yields two entries:
' (A,X) and (B,Y).
Case 11
    Me.SecurityIDs.Add(New SecurityID)
    Me.SecurityIDs(Me.SecurityIDs.Count - 1).SecurityIDSource = psValue

' Tag 12 writes to the most recently added entry, so it must follow a tag 11. With an empty list,
' Count - 1 is -1 and the list access throws.
Case 12
    Me.SecurityIDs(Me.SecurityIDs.Count - 1).SecurityID = psValue

' The count tag matches this empty case and is dropped without logging.
Case 10
        Case Else

            ' Unknown tags are traced only when they carry a value; an unknown tag with an empty
            ' value is dropped silently.
            If Not String.IsNullOrEmpty(psValue) Then
                Trace.WriteLine(String.Format("MsgLiffeXDPOutrightStandingData.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
            End If

    End Select
End Sub

Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    ' The root element is named after the MessageType value. It carries MsgType and each scalar as
    ' attributes, and each identifier becomes a child SecurityID element.
    loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)

    XMLUtil.SaveAttribute(loRoot, "SourceTime", Me.SourceTime, False)
    XMLUtil.SaveAttribute(loRoot, "SymbolIndex", Me.SymbolIndex, False)
    XMLUtil.SaveAttribute(loRoot, "ExchangeCode", Me.ExchangeCode, False)
    XMLUtil.SaveAttribute(loRoot, "ProductCode", Me.ProductCode, False)
    XMLUtil.SaveAttribute(loRoot, "ExpiryDate", Me.ExpiryDate, False)
    XMLUtil.SaveAttribute(loRoot, "ExercisePrice", Me.ExercisePrice, False)
    XMLUtil.SaveAttribute(loRoot, "LotSize", Me.LotSize, False)
    XMLUtil.SaveAttribute(loRoot, "ContractType", Me.ContractType, False)
    XMLUtil.SaveAttribute(loRoot, "OptionType", Me.OptionType, False)
	For Each Inst in SecurityIDs
			Dim loObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "SecurityID", "")
			loRoot.AppendChild(loObj)
			Call XMLUtil.SaveAttribute(loObj, "SecurityIDSource", Inst.SecurityIDSource)
			Call XMLUtil.SaveAttribute(loObj, "SecurityID", Inst.SecurityID)
	Next

    Return loRoot.OuterXml

End Function

End Class
