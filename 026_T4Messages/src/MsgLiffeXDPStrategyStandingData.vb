''' <summary>
''' Holds a strategy's standing data: scalar header fields, a list of identifiers for the strategy
''' itself, and a list of legs, each carrying its own identifier list. It uses the base tag=value
''' codec and writes three counts (tags 8, 11 and 17) before their groups, but parsing ignores them.
''' On parse, group structure comes from order alone: tag 9 opens a strategy identifier, tag 12
''' opens a leg, and tag 18 opens an identifier on the most recent leg. The XML form mirrors this
''' nesting, with LegSecurityID elements inside each Leg element.
''' </summary>
Public Class MsgLiffeXDPStrategyStandingData
    Inherits MsgLiffeXDPRealTimeBase

	' Message Parameters
Public SourceTime As String
Public SymbolIndex As String
Public ExchangeCode As String
Public ProductCode As String
Public ExpiryDate As String
Public ContractType As String
Public StrategyCode As String
	Public SecurityIDs As List(Of SecurityID)
    Public Class SecurityID

        Public SecurityIDSource As String
        Public SecurityID As String

    End Class

	Public Legs As List(Of Leg)
    Public Class Leg

        Public LegSymbolIndex As String
        Public LegPrice As String
        Public LegRatio As String
        Public LegRatioScaleCode As String
        Public LegBuySell As String
	''' <summary>
	''' Created with each Leg, so every leg owns a separate list that ParseTag can add to right
	''' after tag 12. SecurityID here is the outer class's nested type, shared with the
	''' strategy-level list.
	''' </summary>
	Public LegSecurityIDs As New List(Of SecurityID)

    End Class

    Public Sub New()

        MyBase.New(MessageType.LiffeXDPStrategyStandingData, MessageCategory.Depth)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LiffeXDPStrategyStandingData, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        Call MyBase.InitMessageData()
        Me.SourceTime = ""
        Me.SymbolIndex = ""
        Me.ExchangeCode = ""
        Me.ProductCode = ""
        Me.ExpiryDate = ""
        Me.ContractType = ""
        Me.StrategyCode = ""
		' Both group lists are replaced on every reset, which also drops legs and their nested
		' identifiers from any earlier parse.
		SecurityIDs = New List(Of SecurityID)
		Legs = New List(Of Leg)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lsBuilder As New System.Text.StringBuilder

        lsBuilder.Append(BaseBuildMessage)

        ' Add message parameters to data buffer

AddTag(lsBuilder, "1", Me.SourceTime, pbOptional:=False)
AddTag(lsBuilder, "2", Me.SymbolIndex, pbOptional:=False)
AddTag(lsBuilder, "3", Me.ExchangeCode, pbOptional:=False)
AddTag(lsBuilder, "4", Me.ProductCode, pbOptional:=False)
AddTag(lsBuilder, "5", Me.ExpiryDate, pbOptional:=False)
AddTag(lsBuilder, "6", Me.ContractType, pbOptional:=False)
AddTag(lsBuilder, "7", Me.StrategyCode, pbOptional:=False)
' Tag 8 counts strategy identifiers, for example "8=2"; tags 11 and 17 do the same for legs and
' leg identifiers. None of the three is read back.
AddTag(lsBuilder, "8", CStr(Me.SecurityIDs.Count))
		For Each Inst as SecurityID in SecurityIDs
AddTag(lsBuilder, "9", Inst.SecurityIDSource)
AddTag(lsBuilder, "10", Inst.SecurityID)
		Next
AddTag(lsBuilder, "11", CStr(Me.Legs.Count))
		' Per leg, tags 12 to 16 come first, then the leg's identifier count and its 18/19 pairs,
		' so every leg identifier follows its own leg's tag 12.
		For Each Inst as Leg in Legs
AddTag(lsBuilder, "12", Inst.LegSymbolIndex)
AddTag(lsBuilder, "13", Inst.LegPrice)
AddTag(lsBuilder, "14", Inst.LegRatio)
AddTag(lsBuilder, "15", Inst.LegRatioScaleCode)
AddTag(lsBuilder, "16", Inst.LegBuySell)
AddTag(lsBuilder, "17", CStr(Inst.LegSecurityIDs.Count))
			For Each LegInst as SecurityID in Inst.LegSecurityIDs
AddTag(lsBuilder, "18", LegInst.SecurityIDSource)
AddTag(lsBuilder, "19", LegInst.SecurityID)
			Next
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
Case 6 : Me.ContractType = psValue
Case 7 : Me.StrategyCode = psValue

' Tag 9 opens a new strategy-level identifier, and tag 10 fills the last one.
Case 9
    Me.SecurityIDs.Add(New SecurityID)
    Me.SecurityIDs(Me.SecurityIDs.Count - 1).SecurityIDSource = psValue

Case 10
    Me.SecurityIDs(Me.SecurityIDs.Count - 1).SecurityID = psValue

' Tag 12 starts a new leg, and tags 13 to 16 and 18 to 19 apply to the last leg added. For
' example, 12=L1, 18=A, 19=X, 12=L2, 18=B, 19=Y puts (A,X) on L1 and (B,Y) on L2.
Case 12
    Me.Legs.Add(New Leg)
    Me.Legs(Me.Legs.Count - 1).LegSymbolIndex = psValue

Case 13
    Me.Legs(Me.Legs.Count - 1).LegPrice = psValue

Case 14
    Me.Legs(Me.Legs.Count - 1).LegRatio = psValue

Case 15
    Me.Legs(Me.Legs.Count - 1).LegRatioScaleCode = psValue

Case 16
    Me.Legs(Me.Legs.Count - 1).LegBuySell = psValue

' Adds to the current leg's list, so a tag 18 arriving before any tag 12 finds no leg and the
' Count - 1 index throws.
Case 18
    Me.Legs(Me.Legs.Count - 1).LegSecurityIDs.Add(New SecurityID)
    Me.Legs(Me.Legs.Count - 1).LegSecurityIDs(Me.Legs(Me.Legs.Count - 1).LegSecurityIDs.Count - 1).SecurityIDSource = psValue

' Fills the newest identifier of the newest leg, so it needs a tag 18 on that leg first.
Case 19
    Me.Legs(Me.Legs.Count - 1).LegSecurityIDs(Me.Legs(Me.Legs.Count - 1).LegSecurityIDs.Count - 1).SecurityID = psValue

' Count tags 8, 11 and 17 match these empty cases and are discarded without tracing.
Case 8
Case 11
Case 17
        Case Else

            If Not String.IsNullOrEmpty(psValue) Then
                Trace.WriteLine(String.Format("MsgLiffeXDPStrategyStandingData.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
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
    XMLUtil.SaveAttribute(loRoot, "SymbolIndex", Me.SymbolIndex, False)
    XMLUtil.SaveAttribute(loRoot, "ExchangeCode", Me.ExchangeCode, False)
    XMLUtil.SaveAttribute(loRoot, "ProductCode", Me.ProductCode, False)
    XMLUtil.SaveAttribute(loRoot, "ExpiryDate", Me.ExpiryDate, False)
    XMLUtil.SaveAttribute(loRoot, "ContractType", Me.ContractType, False)
    XMLUtil.SaveAttribute(loRoot, "StrategyCode", Me.StrategyCode, False)
	For Each Inst in SecurityIDs
			Dim loObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "SecurityID", "")
			loRoot.AppendChild(loObj)
			Call XMLUtil.SaveAttribute(loObj, "SecurityIDSource", Inst.SecurityIDSource)
			Call XMLUtil.SaveAttribute(loObj, "SecurityID", Inst.SecurityID)
	Next
	For Each Inst in Legs
			Dim loObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
			loRoot.AppendChild(loObj)
			Call XMLUtil.SaveAttribute(loObj, "LegSymbolIndex", Inst.LegSymbolIndex)
			Call XMLUtil.SaveAttribute(loObj, "LegPrice", Inst.LegPrice)
			Call XMLUtil.SaveAttribute(loObj, "LegRatio", Inst.LegRatio)
			Call XMLUtil.SaveAttribute(loObj, "LegRatioScaleCode", Inst.LegRatioScaleCode)
			Call XMLUtil.SaveAttribute(loObj, "LegBuySell", Inst.LegBuySell)
		' Leg identifiers are nested as LegSecurityID children of their Leg element rather than
		' placed under the root.
		For Each LegInst in Inst.LegSecurityIDs
				Dim loLegObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "LegSecurityID", "")
				loObj.AppendChild(loLegObj)
				Call XMLUtil.SaveAttribute(loLegObj, "SecurityIDSource", LegInst.SecurityIDSource)
				Call XMLUtil.SaveAttribute(loLegObj, "SecurityID", LegInst.SecurityID)
		Next
	Next

    Return loRoot.OuterXml

End Function

End Class
