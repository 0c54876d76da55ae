' A market-segment-wide trading state change is held here as a set of segment-level fields plus a
' repeating group of per-instrument statuses, and converted to and from FIX tag=value text and
' XML. InitMessageData resets every field to empty and creates an empty Symbols group. ParseTag
' fills them one tag at a time, but only for tags the base class does not claim. BuildMessageBytes
' writes the base message, then a tag layout chosen by MessageVersion, then encodes it as ASCII.
' BuildMessageXML writes the same data as attributes, with one child element per symbol.
Option Strict Off
Option Explicit On

Imports T4.T4Utils


Public Class MsgFIXSecurityMassStateChange
	Inherits MsgFIXBase
	
	''' <summary>
	''' Every field keeps the raw tag text, with no parsing or validation, and the empty string
	''' means the tag was never set.
	''' </summary>
	Public MarketSegmentID As String
	Public InstrumentScopeProductComplex As String
	Public SecurityMassTradingStatus As String
	Public MassMarketCondition As String
	Public FastMarketIndicator As String
	Public TransactTime As String
	
	''' <summary>
	''' Written only by the branches from EurexEMDI40 onward, under tag 1680.
	''' </summary>
	Public SecurityMassTradingEvent As String
	''' <summary>
	''' SecurityMassStatus, MassSoldOutIndicator and TESSecurityMassStatus are written only by the
	''' EurexEMDI80 and later branches, under tags 30965, 35155 and 35045.
	''' </summary>
	Public SecurityMassStatus As String
	
	Public MassSoldOutIndicator As String
	Public TESSecurityMassStatus As String
	
	''' <summary>
	''' Holds the per-instrument repeating group. It must be non-null before ParseTag runs, because
	''' instrument tags are routed into it.
	''' </summary>
	Public Symbols As GroupList(Of FIXSymbol)
	
	''' <summary>
	''' Used when building an outgoing message; the type is fixed and the category is always Depth.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.FIXSecurityMassStateChange, MessageCategory.Depth)
	End Sub
	
	''' <summary>
	''' Used for a received message; the version and raw bytes go to the base constructor with the
	''' same fixed type and category.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXSecurityMassStateChange, MessageCategory.Depth, piMessageVersion, pbData)
	End Sub
	
	''' <summary>
	''' The base fields are reset first, then a fresh Symbols list replaces any entries from earlier
	''' use, so parsed instruments never pile up across reuse.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MyBase.BaseInitMessageData()
		Symbols = New GroupList(Of FIXSymbol)
		MarketSegmentID = ""
		InstrumentScopeProductComplex = ""
		SecurityMassTradingStatus = ""
		MassMarketCondition = ""
		FastMarketIndicator = ""
		TransactTime = ""
		SecurityMassTradingEvent = ""
		SecurityMassStatus = ""
		MassSoldOutIndicator = ""
		TESSecurityMassStatus = ""
	End Sub
	
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsMessage As New System.Text.StringBuilder
		lsMessage.Append(MyBase.BaseBuildMessage)
		' MessageVersion is cast to the FIX version enum. A version matching no Case produces only
		' the base portion, with no body tags.
		Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
			' This is the oldest layout, and the only one that writes FastMarketIndicator under
			' tag 28828 instead of 2447.
			Case FIXUtil.FixMessageVersion.EurexEMDI, FIXUtil.FixMessageVersion.EurexEMDI25
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "28828", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				' The count tag 146 comes before the group entries. For example, two symbols give
				' 146=2 and then 48, 22, 965 and 326 twice, in that order.
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
				Next item
			' Compared with the previous branch, this adds the mass trading event (1680), moves
			' the fast market flag to 2447, and adds per-symbol tags 1174 and 25045.
			Case FIXUtil.FixMessageVersion.EurexEMDI40, FIXUtil.FixMessageVersion.EurexEMDI50
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "1680", SecurityMassTradingEvent, False)
				MyBase.AddTag(lsMessage, "2447", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
					MyBase.AddTag(lsMessage, "1174", item.SecurityTradingEvent, False)
					MyBase.AddTag(lsMessage, "25045", item.TESSecurityStatus, False)
				Next item
			' Adds MassMarketCondition (28894) and per-symbol MarketCondition (2705). Tag 1680 now
			' follows 2447 instead of coming before it.
			Case FIXUtil.FixMessageVersion.EurexEMDI60, FIXUtil.FixMessageVersion.EurexEMDI61
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "28894", MassMarketCondition, False)
				MyBase.AddTag(lsMessage, "2447", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "1680", SecurityMassTradingEvent, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
					MyBase.AddTag(lsMessage, "2705", item.MarketCondition, False)
					MyBase.AddTag(lsMessage, "1174", item.SecurityTradingEvent, False)
					MyBase.AddTag(lsMessage, "25045", item.TESSecurityStatus, False)
				Next item
			' Same as the previous layout, except that each symbol also carries SoldOutIndicator
			' (25155) between 1174 and 25045.
			Case FIXUtil.FixMessageVersion.EurexEMDI70, FIXUtil.FixMessageVersion.EurexEMDI71
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "28894", MassMarketCondition, False)
				MyBase.AddTag(lsMessage, "2447", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "1680", SecurityMassTradingEvent, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
					MyBase.AddTag(lsMessage, "2705", item.MarketCondition, False)
					MyBase.AddTag(lsMessage, "1174", item.SecurityTradingEvent, False)
					MyBase.AddTag(lsMessage, "25155", item.SoldOutIndicator, False)
					MyBase.AddTag(lsMessage, "25045", item.TESSecurityStatus, False)
				Next item
			' Adds the segment-level tags 30965, 35155 and 35045. It also writes LastFragment
			' (893) after the group, so it is the final tag of the body.
			Case FIXUtil.FixMessageVersion.EurexEMDI80, FIXUtil.FixMessageVersion.EurexEMDI81, FIXUtil.FixMessageVersion.EurexEMDI90, FIXUtil.FixMessageVersion.EurexEMDI91
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "30965", SecurityMassStatus, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "28894", MassMarketCondition, False)
				MyBase.AddTag(lsMessage, "2447", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "1680", SecurityMassTradingEvent, False)
				MyBase.AddTag(lsMessage, "35155", MassSoldOutIndicator, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				MyBase.AddTag(lsMessage, "35045", TESSecurityMassStatus, False)
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
					MyBase.AddTag(lsMessage, "2705", item.MarketCondition, False)
					MyBase.AddTag(lsMessage, "1174", item.SecurityTradingEvent, False)
					MyBase.AddTag(lsMessage, "25155", item.SoldOutIndicator, False)
					MyBase.AddTag(lsMessage, "25045", item.TESSecurityStatus, False)
				Next item
				MyBase.AddTag(lsMessage, "893", LastFragment, False)
			' Same as the previous branch, except that each symbol also carries HighPx (332) and
			' LowPx (333), just before 25045.
			Case FIXUtil.FixMessageVersion.EurexEMDI100, FIXUtil.FixMessageVersion.EurexEMDI101, FIXUtil.FixMessageVersion.EurexEMDI110, FIXUtil.FixMessageVersion.EurexEMDI111, FIXUtil.FixMessageVersion.EurexEMDI120, FIXUtil.FixMessageVersion.EurexEMDI121, FIXUtil.FixMessageVersion.EurexEMDI130, FIXUtil.FixMessageVersion.EurexEMDI131, FIXUtil.FixMessageVersion.EurexEMDI140
				MyBase.AddTag(lsMessage, "1300", MarketSegmentID, False)
				MyBase.AddTag(lsMessage, "1544", InstrumentScopeProductComplex, False)
				MyBase.AddTag(lsMessage, "30965", SecurityMassStatus, False)
				MyBase.AddTag(lsMessage, "1679", SecurityMassTradingStatus, False)
				MyBase.AddTag(lsMessage, "28894", MassMarketCondition, False)
				MyBase.AddTag(lsMessage, "2447", FastMarketIndicator, False)
				MyBase.AddTag(lsMessage, "1680", SecurityMassTradingEvent, False)
				MyBase.AddTag(lsMessage, "35155", MassSoldOutIndicator, False)
				MyBase.AddTag(lsMessage, "60", TransactTime, False)
				MyBase.AddTag(lsMessage, "35045", TESSecurityMassStatus, False)
				MyBase.AddTag(lsMessage, "146", Symbols.Count, False)
				
				For Each item As FIXSymbol In Symbols
					MyBase.AddTag(lsMessage, "48", item.SecurityID, False)
					MyBase.AddTag(lsMessage, "22", item.SecurityIDSource, False)
					MyBase.AddTag(lsMessage, "965", item.SecurityStatus, False)
					MyBase.AddTag(lsMessage, "326", item.SecurityTradingStatus, False)
					MyBase.AddTag(lsMessage, "2705", item.MarketCondition, False)
					MyBase.AddTag(lsMessage, "1174", item.SecurityTradingEvent, False)
					MyBase.AddTag(lsMessage, "25155", item.SoldOutIndicator, False)
					MyBase.AddTag(lsMessage, "332", item.HighPx, False)
					MyBase.AddTag(lsMessage, "333", item.LowPx, False)
					MyBase.AddTag(lsMessage, "25045", item.TESSecurityStatus, False)
				Next item
				MyBase.AddTag(lsMessage, "893", LastFragment, False)
		End Select
		
		' ASCII encoding replaces any non-ASCII character in a field with '?'.
		Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
	End Function
	
	''' <summary>
	''' Returns True when the tag was consumed, either by the base class first or by this class, and
	''' False otherwise.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) Then
			Return True
		Else
			
			' Instrument tags are stored on the entry that Symbols.GetActive returns for that tag
			' number. Tags are accepted whatever the version, so parsing is more lenient than any
			' single layout BuildMessageBytes writes.
			Select Case piTag
				Case 48
					Symbols.GetActive(piTag).SecurityID = psValue
				Case 22
					Symbols.GetActive(piTag).SecurityIDSource = psValue
				Case 965
					Symbols.GetActive(piTag).SecurityStatus = psValue
				Case 326
					Symbols.GetActive(piTag).SecurityTradingStatus = psValue
				Case 2705
					Symbols.GetActive(piTag).MarketCondition = psValue
				Case 1174
					Symbols.GetActive(piTag).SecurityTradingEvent = psValue
				Case 25045
					Symbols.GetActive(piTag).TESSecurityStatus = psValue
				Case 25155
					Symbols.GetActive(piTag).SoldOutIndicator = psValue
				Case 332
					Symbols.GetActive(piTag).HighPx = psValue
				Case 333
					Symbols.GetActive(piTag).LowPx = psValue
				Case 1300
					MarketSegmentID = psValue
				Case 1544
					InstrumentScopeProductComplex = psValue
				Case 1679
					SecurityMassTradingStatus = psValue
				Case 28894
					MassMarketCondition = psValue
				' Both fast-market tag numbers land in one field. A message parsed with 28828 is
				' therefore re-emitted under 2447 by every layout except the two oldest.
				Case 2447, 28828
					FastMarketIndicator = psValue
				Case 60
					TransactTime = psValue
				Case 1680
					SecurityMassTradingEvent = psValue
				Case 30965
					SecurityMassStatus = psValue
				Case 35155
					MassSoldOutIndicator = psValue
				Case 35045
					TESSecurityMassStatus = psValue
				Case 893
					LastFragment = psValue
				' The group count is accepted but its value is ignored, because BuildMessageBytes
				' recomputes it from Symbols.Count. Returning True keeps it from being reported as
				' unknown.
				Case 146
					
				' Only tags that neither the base class nor any Case above recognises reach this
				' point.
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function
	
	''' <summary>
	''' Unlike BuildMessageBytes, this writes all ten segment-level fields whatever the version.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loXMLDoc As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode
		' The root element is named after the message type's enum name, and base attributes go on
		' it before this class's own.
		loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loXMLDoc.AppendChild(loNode)
		MyBase.SaveBaseAttributes(loNode)
		XMLUtil.SaveAttribute(loNode, "MarketSegmentID", MarketSegmentID, False)
		XMLUtil.SaveAttribute(loNode, "InstrumentScopeProductComplex", InstrumentScopeProductComplex, False)
		XMLUtil.SaveAttribute(loNode, "SecurityMassTradingStatus", SecurityMassTradingStatus, False)
		XMLUtil.SaveAttribute(loNode, "MassMarketCondition", MassMarketCondition, False)
		XMLUtil.SaveAttribute(loNode, "FastMarketIndicator", FastMarketIndicator, False)
		XMLUtil.SaveAttribute(loNode, "TransactTime", TransactTime, False)
		XMLUtil.SaveAttribute(loNode, "SecurityMassTradingEvent", SecurityMassTradingEvent, False)
		XMLUtil.SaveAttribute(loNode, "SecurityMassStatus", SecurityMassStatus, False)
		XMLUtil.SaveAttribute(loNode, "MassSoldOutIndicator", MassSoldOutIndicator, False)
		XMLUtil.SaveAttribute(loNode, "TESSecurityMassStatus", TESSecurityMassStatus, False)
		
		' Each symbol appends its own element under the root, in list order.
		For Each loObj As FIXSymbol In Me.Symbols
			loObj.AddMessageXML(loNode)
		Next loObj
		Return loNode.OuterXml
	End Function
End Class
