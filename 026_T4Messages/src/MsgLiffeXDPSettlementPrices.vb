''' <summary>
''' Holds a settlement price message: four header strings plus a repeating list of updates, each
''' with a symbol index, identifier source, identifier and price. It uses the base tag=value codec,
''' writing tags 1 to 4, a count as tag 5, then tags 6 to 9 per update. It also builds an XML
''' element with one Update child per entry. On parse, tag 6 opens each update and tags 7 to 9 fill
''' the latest one, so the count tag is ignored.
''' </summary>
Public Class MsgLiffeXDPSettlementPrices
    Inherits MsgLiffeXDPRealTimeBase

	' Message Parameters
Public SourceTime As String
Public InfoBlockType As String
Public InfoBlock As String
Public UpdateType As String
	''' <summary>
	''' Replaced with an empty list on every reset, so a re-parse does not append to earlier
	''' updates.
	''' </summary>
	Public Updates As List(Of Update)
    Public Class Update

        Public SymbolIndex As String
        Public SecurityIDSource As String
        Public SecurityID As String
        Public Price As String

    End Class

    Public Sub New()

        MyBase.New(MessageType.LiffeXDPSettlementPrices, MessageCategory.Depth)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LiffeXDPSettlementPrices, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        Call MyBase.InitMessageData()
        Me.SourceTime = ""
        Me.InfoBlockType = ""
        Me.InfoBlock = ""
        Me.UpdateType = ""
		Updates = New List(Of Update)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lsBuilder As New System.Text.StringBuilder

        lsBuilder.Append(BaseBuildMessage)

        ' Add message parameters to data buffer

AddTag(lsBuilder, "1", Me.SourceTime, pbOptional:=False)
AddTag(lsBuilder, "2", Me.InfoBlockType, pbOptional:=False)
AddTag(lsBuilder, "3", Me.InfoBlock, pbOptional:=False)
AddTag(lsBuilder, "4", Me.UpdateType, pbOptional:=False)
' The count is written as text; for example, three updates give "5=3". It is informational only,
' since ParseTag skips tag 5.
AddTag(lsBuilder, "5", CStr(Me.Updates.Count))
		' Tag 6 must lead each update because it is the tag that creates the entry on parse.
		For Each Inst as Update in Updates
AddTag(lsBuilder, "6", Inst.SymbolIndex)
AddTag(lsBuilder, "7", Inst.SecurityIDSource)
AddTag(lsBuilder, "8", Inst.SecurityID)
AddTag(lsBuilder, "9", Inst.Price)
		Next

        Return System.Text.Encoding.ASCII.GetBytes(lsBuilder.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)

        Select Case piTag

Case 1 : Me.SourceTime = psValue
Case 2 : Me.InfoBlockType = psValue
Case 3 : Me.InfoBlock = psValue
Case 4 : Me.UpdateType = psValue

Case 6
    Me.Updates.Add(New Update)
    Me.Updates(Me.Updates.Count - 1).SymbolIndex = psValue

' Tags 7, 8 and 9 assign to the last update, so they need a preceding tag 6. With no update yet,
' Count - 1 is -1 and the index throws.
Case 7
    Me.Updates(Me.Updates.Count - 1).SecurityIDSource = psValue

Case 8
    Me.Updates(Me.Updates.Count - 1).SecurityID = psValue

Case 9
    Me.Updates(Me.Updates.Count - 1).Price = psValue

' Tag 5 lands here and is ignored without a trace.
Case 5
        Case Else

            If Not String.IsNullOrEmpty(psValue) Then
                Trace.WriteLine(String.Format("MsgLiffeXDPSettlementPrices.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
            End If

    End Select
End Sub

Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)

    XMLUtil.SaveAttribute(loRoot, "SourceTime", Me.SourceTime, False)
    XMLUtil.SaveAttribute(loRoot, "InfoBlockType", Me.InfoBlockType, False)
    XMLUtil.SaveAttribute(loRoot, "InfoBlock", Me.InfoBlock, False)
    XMLUtil.SaveAttribute(loRoot, "UpdateType", Me.UpdateType, False)
	' Each update becomes an Update child element under the root, in list order.
	For Each Inst in Updates
			Dim loObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
			loRoot.AppendChild(loObj)
			Call XMLUtil.SaveAttribute(loObj, "SymbolIndex", Inst.SymbolIndex)
			Call XMLUtil.SaveAttribute(loObj, "SecurityIDSource", Inst.SecurityIDSource)
			Call XMLUtil.SaveAttribute(loObj, "SecurityID", Inst.SecurityID)
			Call XMLUtil.SaveAttribute(loObj, "Price", Inst.Price)
	Next

    Return loRoot.OuterXml

End Function

End Class
