' Holds a security list response and converts it between FIX tag text, parsed tag values and XML.
' BuildMessageBytes appends the base header text, then a tag layout picked by the message version,
' LME or NADEX. Both layouts use nested repeating groups for symbols, strikes, instrument
' attributes, underlyings, stips and alternate IDs. ParseTag receives one tag at a time after the
' base class declines it, and routes the value either to a header field or, through GetActive,
' into the current entry of the right group. InitMessageData empties every string field and
' creates the group lists that the other methods read and fill.
Imports System.Data
Imports System.Text
Imports T4.Fix

Public Class MsgFIXSecurityList : Inherits MsgFIXBase

	Public SecurityReqID As String ' 320 Ref>
	Public SecurityResponseID As String ' 322 Ref>
	Public SecurityRequestResult As String ' 560 Ref>
	Public SubscriptionRequestType As String ' 263 Ref>
    ''' <summary>
    ''' ParseTag reads this from tag 10027, and the LME output writes it back under the same tag.
    ''' </summary>
    Public NoOfMonthlyContracts As String
    ''' <summary>
    ''' Repeating group of instruments; its Count is written as tag 146 before the entries, and
    ''' parsed symbol tags land in the entry that GetActive returns.
    ''' </summary>
    Public Symbols As MsgFIXRoot.GroupList(Of FIXSymbol)
    Public Text As String ' 58 Ref>
	''' <summary>
	''' Read from tag 393 and saved to XML, but neither version of BuildMessageBytes writes it.
	''' </summary>
	Public TotNoRelatedSym As String ' 393 Ref>
	''' <summary>
	''' Filled from leg tags 600 to 624 while parsing and saved to XML; no version of
	''' BuildMessageBytes writes legs.
	''' </summary>
	Public Legs As MsgFIXRoot.GroupList(Of FIXLeg)

	Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXSecurityList, T4.Messages.MessageCategory.Depth)
	End Sub

	''' <summary>
	''' Passes the version and raw bytes to the base along with the type and category; the version
	''' later picks the tag layout in BuildMessageBytes.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(T4.Messages.MessageType.FIXSecurityList, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
	End Sub

    ''' <summary>
    ''' Gives both groups new, empty lists, so the For Each loops and Count reads in the build
    ''' methods find a list rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        Symbols = New MsgFIXRoot.GroupList(Of FIXSymbol)
        SecurityReqID = ""
        SecurityResponseID = ""
        SecurityRequestResult = ""
        SubscriptionRequestType = ""
        NoOfMonthlyContracts = ""
        Text = ""
        TotNoRelatedSym = ""
        Legs = New MsgFIXRoot.GroupList(Of FIXLeg)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strMessage As New StringBuilder

        strMessage.Append(BaseBuildMessage())

        ' The version stored on the base picks the layout; a version other than LME or NADEX
        ' matches no case, so only the base text is returned.
        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)

            Case FIXUtil.FixMessageVersion.LME

                AddTag(strMessage, "320", Me.SecurityReqID, False)     ' SecurityReqID    

                AddTag(strMessage, "322", Me.SecurityResponseID, False)    ' SecurityResponseID

                AddTag(strMessage, "560", Me.SecurityRequestResult, True)      ' SecurityRequestResult

                ' LastFragment is not declared in this class; it comes from the base type.
                AddTag(strMessage, "893", Me.LastFragment, True)   ' LastFragment

                AddTag(strMessage, "10027", Me.NoOfMonthlyContracts, True) ' No of Monthly Contracts

                ' FIX repeating groups put the count tag before the entries, and each entry starts
                ' with its first tag, 55 here, which marks where one symbol ends and the next
                ' begins.
                AddTag(strMessage, "146", Me.Symbols.Count, False)     ' NoRelatedSym

                For Each sym In Me.Symbols

                    AddTag(strMessage, "55", sym.Symbol, True) ' Symbol

                    AddTag(strMessage, "15", sym.Currency, False)  ' Currency

                    AddTag(strMessage, "461", sym.CFICode, True)   ' CFICode

                    AddTag(strMessage, "10004", sym.PromptType, True)  ' PromptType

                    AddTag(strMessage, "541", sym.MaturityDate, True)  ' MaturityDate

                    AddTag(strMessage, "10000", sym.MaturityRollingPrompt, True)  ' MaturityRollingPrompt

                    AddTag(strMessage, "10011", sym.RollingPromptDate, True)  ' RollingPromptDate

                    AddTag(strMessage, "10001", sym.MaturityAveragePrompt, True)  ' MaturityAveragePrompt

                    AddTag(strMessage, "10026", sym.IsMonthlyContract, True)  ' IsMonthlyContract

                    AddTag(strMessage, "5474", sym.AbbreviatedPrice, True)  ' AbbreviatedPrice

                    AddTag(strMessage, "10006", sym.SecurityStrikeType, True)  ' SecurityStrikeType

                    ' The strikes count and entries are written only when the symbol has strikes,
                    ' so a symbol with none gets no 10007 tag. Two strikes give 10007 with 2, then
                    ' 10008, 10009, 10008, 10009.
                    If sym.Strikes.Count > 0 Then

                        AddTag(strMessage, "10007", sym.Strikes.Count, False)  ' No Of Strikes

                        For Each st As FIXStrike In sym.Strikes

                            AddTag(strMessage, "10008", st.StrikeLowLimit, True)   ' StrikeLowLimit

                            AddTag(strMessage, "10009", st.StrikeGradation, True)  ' StrikeGradation

                        Next

                    End If

                Next

                AddTag(strMessage, "58", Me.Text, True)    ' Text

            ' The NADEX layout writes a different tag set per symbol and no Text, and it ends with
            ' SubscriptionRequestType.
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(strMessage, "320", Me.SecurityReqID, False)     ' SecurityReqID    

                AddTag(strMessage, "560", Me.SecurityRequestResult, False)      ' SecurityRequestResult

                AddTag(strMessage, "146", Me.Symbols.Count, False)     ' NoRelatedSym

                For Each sym In Me.Symbols

                    AddTag(strMessage, "55", sym.Symbol, False) ' Symbol

                    AddTag(strMessage, "48", sym.SecurityID, False)  ' SecurityID

                    AddTag(strMessage, "460", sym.Product, False)   ' Product

                    AddTag(strMessage, "167", sym.SecurityType, False)  ' SecurityType

                    AddTag(strMessage, "762", sym.SecuritySubType, True)   ' SecuritySubType

                    AddTag(strMessage, "541", sym.MaturityDate, False)  ' MaturityDate

                    AddTag(strMessage, "202", sym.StrikePrice, False)  ' StrikePrice

                    AddTag(strMessage, "969", sym.MinPriceIncrement, False)  'MinPriceIncrement

                    AddTag(strMessage, "996", sym.UnitofMeasure, False) ' UnitofMeasure

                    AddTag(strMessage, "1482", sym.OptPayoutType, False)

                    AddTag(strMessage, "1199", sym.CapPrice, False) ' CapPrice
                    AddTag(strMessage, "1200", sym.FloorPrice, False) ' FloorPrice

                    AddTag(strMessage, "107", sym.SecurityDesc, False) ' SecurityDesc

                    AddTag(strMessage, "22", sym.SecurityIDSource, False)

                    ' Unlike the strikes in the LME branch, the attribute count is written even
                    ' when it is zero, followed by no entries.
                    AddTag(strMessage, "870", sym.InstAttribs.Count, False)

                    For Each ia As FIXInstAttrib In sym.InstAttribs

                        AddTag(strMessage, "871", ia.InstAttribType, False)

                        AddTag(strMessage, "872", ia.InstAttribValue, False)

                    Next


                    ' Underlyings Group

                    AddTag(strMessage, "711", sym.Underlyings.Count, False)

                    ' Each underlying writes its symbol and maturity, then optional stips, then
                    ' its alternate IDs.
                    For Each Und As FIXUnderlying In sym.Underlyings

                        AddTag(strMessage, "311", Und.UnderlyingSymbol, False) ' Underlying Symbol 

                        AddTag(strMessage, "313", Und.UnderlyingMaturityMonthYear, False) ' UnderlyingMaturityMonthYear 

                        ' Underlying Stips
                        If Und.UnderlyingStips.Count > 0 Then

                            ' The stips count is written only when at least one stip exists.
                            AddTag(strMessage, "887", Und.UnderlyingStips.Count, False) ' No Of Underlying Stips 

                            For Each UndStip As FIXUnderlyingStip In Und.UnderlyingStips

                                AddTag(strMessage, "888", UndStip.UnderlyingStipType, False)

                                AddTag(strMessage, "889", UndStip.UnderlyingStipValue, False)

                            Next

                        End If

                        ' UnderlyingsecurityAltId
                        AddTag(strMessage, "457", Und.UnderlyingSecurityAltID.Count, False) ' No Of ALT ID 

                        ' Tag 457 just above is written even when the count is zero; each
                        ' alternate ID then writes 458 before 459.
                        For Each AltId As FIXSecurityAltID In Und.UnderlyingSecurityAltID

                            AddTag(strMessage, "458", AltId.SecurityAltID, False)

                            AddTag(strMessage, "459", AltId.SecurityAltIDSource, False)

                        Next

                    Next

                    ' Currency comes after the nested groups here, whereas the LME layout writes
                    ' it second in each symbol.
                    AddTag(strMessage, "15", sym.Currency, False)  ' Currency

                Next

                AddTag(strMessage, "263", Me.SubscriptionRequestType, False)

        End Select

        ' ASCII encoding turns any character outside the ASCII range into a question mark.
        Return System.Text.Encoding.ASCII.GetBytes(strMessage.ToString)

    End Function

    ''' <summary>
    ''' Parses one tag and returns True when this class or the base consumed it, or False when
    ''' neither knows it. Tags from both layouts are accepted whatever the message version.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

		' Base tags are tried first, so a tag number the base also handles never reaches the cases
		' below.
		If MyBase.ParseTag(piTag, psValue) Then Return True

		Select Case piTag

			Case 320 : Me.SecurityReqID = psValue

			Case 322 : Me.SecurityResponseID = psValue

			Case 560 : Me.SecurityRequestResult = psValue

            Case 263 : Me.SubscriptionRequestType = psValue

            Case 10027 : Me.NoOfMonthlyContracts = psValue

            ' Group count tags 146 and 555 are accepted but store nothing; TotNoRelatedSym comes
            ' from tag 393 instead.
            Case 146 ' FIXSymbol

            Case 555 ' NoLegs

            ' GetActive is given the tag number and returns the group entry that receives the
            ' value, so the same call shape serves every per-symbol field.
            Case 55 : Symbols.GetActive(piTag).Symbol = psValue

            Case 461 : Symbols.GetActive(piTag).CFICode = psValue

            Case 10004 : Symbols.GetActive(piTag).PromptType = psValue

            Case 541 : Symbols.GetActive(piTag).MaturityDate = psValue

            Case 10000 : Symbols.GetActive(piTag).MaturityRollingPrompt = psValue

            Case 10011 : Symbols.GetActive(piTag).RollingPromptDate = psValue

            Case 10001 : Symbols.GetActive(piTag).MaturityAveragePrompt = psValue

            Case 10026 : Symbols.GetActive(piTag).IsMonthlyContract = psValue

            Case 5474 : Symbols.GetActive(piTag).AbbreviatedPrice = psValue

            Case 10006 : Symbols.GetActive(piTag).SecurityStrikeType = psValue

            Case 202 : Symbols.GetActive(piTag).StrikePrice = psValue

            Case 48 : Symbols.GetActive(piTag).SecurityID = psValue

            Case 460 : Symbols.GetActive(piTag).Product = psValue

            Case 167 : Symbols.GetActive(piTag).SecurityType = psValue

            Case 762 : Symbols.GetActive(piTag).SecuritySubType = psValue

            Case 969 : Symbols.GetActive(piTag).MinPriceIncrement = psValue

            ' Tags 9850, 6350, 9800 and 231 are stored on the symbol when parsed, but
            ' BuildMessageBytes writes none of them.
            Case 9850 : Symbols.GetActive(piTag).MinCabPrice = psValue

            Case 6350 : Symbols.GetActive(piTag).TickRule = psValue

            Case 9800 : Symbols.GetActive(piTag).PriceDisplayFormat = psValue

            Case 996 : Symbols.GetActive(piTag).UnitofMeasure = psValue

            Case 1482 : Symbols.GetActive(piTag).OptPayoutType = psValue

            Case 1199 : Symbols.GetActive(piTag).CapPrice = psValue

            Case 1200 : Symbols.GetActive(piTag).FloorPrice = psValue

            Case 107 : Symbols.GetActive(piTag).SecurityDesc = psValue

            Case 15 : Symbols.GetActive(piTag).Currency = psValue

            Case 22 : Symbols.GetActive(piTag).SecurityIDSource = psValue

            Case 231 : Symbols.GetActive(piTag).ContractMultiplier = psValue

            ' Tag 5046 fills the same MinPriceIncrement field as tag 969, so whichever arrives
            ' later is kept.
            Case 5046 : Symbols.GetActive(piTag).MinPriceIncrement = psValue

            ' Count tags for nested groups (870, 711, 457, 887, 10007) only call GetActive on the
            ' symbol list with the tag and keep nothing; the count value itself is not stored.
            Case 870 ' Instrument Attributes
                Symbols.GetActive(piTag)

            Case 871 : Symbols.GetActive(piTag).InstAttribs.GetActive(piTag).InstAttribType = psValue
            Case 872 : Symbols.GetActive(piTag).InstAttribs.GetActive(piTag).InstAttribValue = psValue

            Case 711 ' No Underlyings Group
                Symbols.GetActive(piTag)

            Case 311 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingSymbol = psValue

            Case 313 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingMaturityMonthYear = psValue


            Case 457 ' The No Of ALT Id Identifier 
                Symbols.GetActive(piTag)

            ' Alternate ID tags walk three levels: the active symbol, its active underlying, then
            ' that underlying's active alternate ID.
            Case 458 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltID = psValue

            Case 459 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltIDSource = psValue

            Case 887
                Symbols.GetActive(piTag)

            Case 888 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingStips.GetActive(piTag).UnderlyingStipType = psValue

            Case 889 : Symbols.GetActive(piTag).Underlyings.GetActive(piTag).UnderlyingStips.GetActive(piTag).UnderlyingStipValue = psValue


            Case 10007 ' No Of Strikes
                Symbols.GetActive(piTag)

            Case 10008 : Symbols.GetActive(piTag).Strikes.GetActive(piTag).StrikeLowLimit = psValue

            Case 10009 : Symbols.GetActive(piTag).Strikes.GetActive(piTag).StrikeGradation = psValue

            Case 58 : Me.Text = psValue

            Case 393 : Me.TotNoRelatedSym = psValue

            Case 600 : Legs.GetActive(piTag).LegSymbol = psValue

            Case 602 : Legs.GetActive(piTag).LegSecurityID = psValue

            Case 611 : Legs.GetActive(piTag).LegMaturityDate = psValue

            Case 623 : Legs.GetActive(piTag).LegRatioQty = psValue

            Case 624 : Legs.GetActive(piTag).LegSide = psValue

            ' Unknown tags return False, so the caller can see they were not handled.
            Case Else : Return False
                

		End Select
		Return True
	End Function

	''' <summary>
	''' Builds a standalone XML element named after the message type. It holds the base attributes,
	''' then the header fields, then one child for each symbol and each leg, each added by its own
	''' AddMessageXML. The XmlDocument only creates the node, and only the node's OuterXml is
	''' returned.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
        Dim objXmlDoc As New Xml.XmlDocument
        Dim objNode As Xml.XmlNode = objXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		objXmlDoc.AppendChild(objNode)

        SaveBaseAttributes(objNode)

		XMLUtil.SaveAttribute(objNode, "SecurityReqID", Me.SecurityReqID)

		XMLUtil.SaveAttribute(objNode, "SecurityResponseID", Me.SecurityResponseID)

		XMLUtil.SaveAttribute(objNode, "SecurityRequestResult", Me.SecurityRequestResult)

        XMLUtil.SaveAttribute(objNode, "SubscriptionRequestType", Me.SubscriptionRequestType)

        XMLUtil.SaveAttribute(objNode, "NoOfMonthlyContracts", Me.NoOfMonthlyContracts)

		XMLUtil.SaveAttribute(objNode, "Text", Me.Text)

		XMLUtil.SaveAttribute(objNode, "TotNoRelatedSym", Me.TotNoRelatedSym)

		For Each sym In Symbols

			sym.AddMessageXML(objNode)

		Next

		For Each leg In Legs

			leg.AddMessageXML(objNode)

		Next

		Return objNode.OuterXml

	End Function

End Class
