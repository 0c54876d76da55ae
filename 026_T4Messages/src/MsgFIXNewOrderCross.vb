' Represents a cross order as one message. The message carries several order sides, each of which
' can hold allocation sub-entries, plus one shared list of legs, and it is converted between field
' values, tag=value bytes and XML. InitMessageData gives every group an empty list to start from.
' BuildMessageBytes writes the base message and then this class's tags in a fixed order, and only
' for the ICE version. ParseTag reads tags back one at a time and offers each tag to the base
' class first. Repeating groups are held in GroupList instances, and values parsed for a group go
' to the entry that GetActive returns.
Imports System.Text
Imports T4.Messages.FIXUtil
Public Class MsgFIXNewOrderCross : Inherits MsgFIXBase

    Public CrossID As String
    Public CrossType As String
    Public TrdType As String
    Public ExecInst As String
    ''' <summary>
    ''' One MsgFIXNewOrder per side of the cross. The sides are written under count tag 552, and
    ''' ParseTag fills them through Sides.GetActive rather than by index.
    ''' </summary>
    Public Sides As GroupList(Of MsgFIXNewOrder)
    Public HedgeOnly As String
    Public BypassMQR As String
    ''' <summary>
    ''' Legs shared by the whole cross. They are written under count tag 555 after all sides, and
    ''' only when Sides has at least one entry.
    ''' </summary>
    Public Legs As GroupList(Of FIXLeg)
    Public TransactDetails As String
    Public BenchmarkPrice As String
    Public BenchmarkPriceType As String

    ''' <summary>
    ''' Creates an empty message with the FIXNewOrderCross type and the Order category.
    ''' </summary>
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXNewOrderCross, T4.Messages.MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXNewOrderCross, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base data first. It then sets the single-value fields to empty strings and gives
    ''' Sides and Legs fresh empty lists, so the group loops in BuildMessageBytes and the GetActive
    ''' calls in ParseTag have a list to work on.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        CrossID = ""
        CrossType = ""
        TrdType = ""
        Sides = New GroupList(Of MsgFIXNewOrder)
        HedgeOnly = ""
        BypassMQR = ""
        Legs = New GroupList(Of FIXLeg)
        TransactDetails = ""
        BenchmarkPrice = ""
        BenchmarkPriceType = ""
    End Sub

    ''' <summary>
    ''' Appends this class's tags after the text from BaseBuildMessage and encodes the combined
    ''' string. The tag order here is the order that ParseTag sees when the message is read back.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder

        sb.Append(BaseBuildMessage())

        ' ICE is the only case, so for any other version the result holds just the base message
        ' text.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FixMessageVersion.ICE
                AddTag(sb, "548", CrossID)
                AddTag(sb, "549", CrossType)
                AddTag(sb, "828", TrdType, True)
                AddTag(sb, "18", ExecInst, True)
                AddTag(sb, "9033", HedgeOnly, True)
                AddTag(sb, "9035", BypassMQR, True)
                AddTag(sb, "9123", TransactDetails, True)
                AddTag(sb, "662", BenchmarkPrice, True)
                AddTag(sb, "663", BenchmarkPriceType, True)
                ' With no sides, neither the side group nor the leg group is written, even when
                ' Legs has entries, because the legs are written once after the side loop.
                If Sides.Count > 0 Then
                    ' The count tag precedes the entries. ParseTag accepts 552 but does not store
                    ' it, because Sides is filled through GetActive instead.
                    AddTag(sb, "552", Sides.Count)
                    ' Each side is written in a fixed order: ClOrdID (tag 11) first, then
                    ' identity, instrument, side, time, quantity and price tags, then the
                    ' allocation sub-group, and last the clearing, regulatory, RFQ and self-match
                    ' tags.
                    For Each fixOrder In Sides
                        AddTag(sb, "11", fixOrder.ClOrdID)
                        AddTag(sb, "109", fixOrder.ClientID)
                        AddTag(sb, "115", fixOrder.OnBehalfOfCompID)
                        AddTag(sb, "116", fixOrder.OnBehalfOfSubID)
                        AddTag(sb, "144", fixOrder.OnBehalfOfLocationID)
                        AddTag(sb, "9139", fixOrder.OriginatorUserId)
                        AddTag(sb, "21", fixOrder.HandlInst)
                        AddTag(sb, "55", fixOrder.Symbol)
                        AddTag(sb, "167", fixOrder.SecurityType, True)
                        AddTag(sb, "54", fixOrder.Side)
                        AddTag(sb, "77", fixOrder.PositionEffect, True)
                        AddTag(sb, "60", fixOrder.TransactTime)
                        AddTag(sb, "38", fixOrder.OrderQty)
                        AddTag(sb, "40", fixOrder.OrdType)
                        AddTag(sb, "44", fixOrder.Price, True)
                        AddTag(sb, "1031", fixOrder.CustOrderHandlingInst, True)
                        AddTag(sb, "423", fixOrder.PriceType, True)
                        AddTag(sb, "59", fixOrder.TimeInForce, True)
                        AddTag(sb, "9121", fixOrder.MemoField, True)

                        ' The alloc sub-group is written only when the side has allocations. For
                        ' example, a side with two allocs writes tag 78 for a count of 2, followed
                        ' by two runs of 209, 9196, 79 and 80.
                        If fixOrder.Allocs.Count > 0 Then
                            ' add sub group count
                            AddTag(sb, "78", fixOrder.Allocs.Count)
                            ' add sub groups
                            For Each fixAlloc In fixOrder.Allocs
                                AddTag(sb, "209", fixAlloc.AllocHandlInst)
                                AddTag(sb, "9196", fixAlloc.GiveUpClearingFirm)
                                AddTag(sb, "79", fixAlloc.AllocAccount)
                                AddTag(sb, "80", fixAlloc.AllocQty)
                            Next
                        End If

                        AddTag(sb, "440", fixOrder.ClearingAccount, True)
                        AddTag(sb, "439", fixOrder.ClearingFirm, True)
                        AddTag(sb, "9195", fixOrder.AccountCode, True)
                        AddTag(sb, "9208", fixOrder.CtiCode, True)
                        AddTag(sb, "9207", fixOrder.CustomerAccountRefId, True)
                        AddTag(sb, "9700", fixOrder.DirectElectronicAccess, True)
                        AddTag(sb, "9701", fixOrder.TradingCapacity, True)
                        AddTag(sb, "9702", fixOrder.LiquidityProvision, True)
                        AddTag(sb, "9703", fixOrder.CommodityDerivIndicator, True)
                        AddTag(sb, "9704", fixOrder.InvestmentDecision, True)
                        AddTag(sb, "9705", fixOrder.ExecutionDecision, True)
                        AddTag(sb, "9706", fixOrder.ClientIDCode, True)
                        AddTag(sb, "9707", fixOrder.MiFIDID, True)
                        AddTag(sb, "9214", fixOrder.RFQPrice, True)
                        AddTag(sb, "9211", fixOrder.RFQQuantity, True)
                        AddTag(sb, "9821", fixOrder.SelfMatchPreventionID, True)
                        AddTag(sb, "9822", fixOrder.SelfMatchPreventionInstruction, True)
                        AddTag(sb, "1028", fixOrder.ManualOrderIndicator, True)

                    Next
                    ' Tag 555 is written with Legs.Count even when that count is zero, as long as
                    ' at least one side exists. For example, two sides and no legs end the message
                    ' with a 555 tag for a count of 0.
                    AddTag(sb, "555", Legs.Count)
                    For Each fixLeg In Legs
                        AddTag(sb, "609", fixLeg.LegSecurityType, True)
                        AddTag(sb, "600", fixLeg.LegSymbol, True)
                        AddTag(sb, "602", fixLeg.LegSecurityID, True)
                        AddTag(sb, "603", fixLeg.LegSecurityIDSource, True)
                        AddTag(sb, "613", fixLeg.LegOptAttribute, True)
                        AddTag(sb, "687", fixLeg.LegRatioQty, True)
                        AddTag(sb, "566", fixLeg.LegPrice, True)
                        AddTag(sb, "9122", fixLeg.LegMemoField, True)
                    Next
                End If
        End Select

        ' Encoding.ASCII replaces any character outside the 0–127 range with '?', so non-ASCII
        ' text in a field does not survive the conversion to bytes.
        Return Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' Handles one tag/value pair at a time. It returns True when either the base class or this
    ''' class recognises the tag, and False only for tags that neither level handles.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Dim res As Boolean

        ' Base tags take priority, so a tag number that the base class accepts never reaches the
        ' cases below, even if one of them lists the same number.
        If MyBase.ParseTag(piTag, psValue) Then
            res = True
        Else
            Select Case piTag
                ' Message-level fields are plain overwrites. If a tag repeats, the last value read
                ' is kept.
                Case 18 : ExecInst = psValue
                Case 548 : CrossID = psValue
                Case 549 : CrossType = psValue
                Case 662 : BenchmarkPrice = psValue
                Case 663 : BenchmarkPriceType = psValue
                Case 828 : TrdType = psValue

                Case 9123
                    TransactDetails = psValue

                ' Side fields are stored on whatever entry Sides.GetActive returns for this tag
                ' number. The tag is passed along with the lookup, so which side receives a value
                ' depends on GetActive and not on a counter in this method.
                Case 11
                    Sides.GetActive(piTag).ClOrdID = psValue
                Case 109
                    Sides.GetActive(piTag).ClientID = psValue
                Case 115
                    Sides.GetActive(piTag).OnBehalfOfCompID = psValue
                Case 116
                    Sides.GetActive(piTag).OnBehalfOfSubID = psValue
                Case 144
                    Sides.GetActive(piTag).OnBehalfOfLocationID = psValue
                Case 9139
                    Sides.GetActive(piTag).OriginatorUserId = psValue
                Case 21
                    Sides.GetActive(piTag).HandlInst = psValue
                Case 55
                    Sides.GetActive(piTag).Symbol = psValue
                Case 167
                    Sides.GetActive(piTag).SecurityType = psValue
                Case 54
                    Sides.GetActive(piTag).Side = psValue
                Case 77
                    Sides.GetActive(piTag).PositionEffect = psValue
                Case 60
                    Sides.GetActive(piTag).TransactTime = psValue
                Case 38
                    Sides.GetActive(piTag).OrderQty = psValue
                Case 40
                    Sides.GetActive(piTag).OrdType = psValue
                Case 44
                    Sides.GetActive(piTag).Price = psValue
                Case 423
                    Sides.GetActive(piTag).PriceType = psValue
                Case 59
                    Sides.GetActive(piTag).TimeInForce = psValue
                Case 9121
                    Sides.GetActive(piTag).MemoField = psValue

                Case 440
                    Sides.GetActive(piTag).ClearingAccount = psValue
                Case 439
                    Sides.GetActive(piTag).ClearingFirm = psValue
                Case 9195
                    Sides.GetActive(piTag).AccountCode = psValue
                Case 9208
                    Sides.GetActive(piTag).CtiCode = psValue

                Case 9207
                    Sides.GetActive(piTag).CustomerAccountRefId = psValue

                Case 1031
                    Sides.GetActive(piTag).CustOrderHandlingInst = psValue

                ' The alloc count value is discarded. This call only touches the active side, and
                ' the alloc entries themselves are reached through the nested Allocs.GetActive
                ' calls below.
                Case 78
                    Sides.GetActive(piTag)
                Case 209
                    ' Alloc values are trimmed of surrounding spaces with Trim. Every other value
                    ' in this method is stored exactly as received.
                    Sides.GetActive(piTag).Allocs.GetActive(piTag).AllocHandlInst = Trim(psValue)
                Case 9196
                    Sides.GetActive(piTag).Allocs.GetActive(piTag).GiveUpClearingFirm = Trim(psValue)
                Case 79
                    Sides.GetActive(piTag).Allocs.GetActive(piTag).AllocAccount = Trim(psValue)
                Case 80
                    Sides.GetActive(piTag).Allocs.GetActive(piTag).AllocQty = Trim(psValue)

                ' The 9700–9707 tags go to the active side, in the same place where
                ' BuildMessageBytes writes them for each side.
                Case 9700
                    Sides.GetActive(piTag).DirectElectronicAccess = psValue
                Case 9701
                    Sides.GetActive(piTag).TradingCapacity = psValue
                Case 9702
                    Sides.GetActive(piTag).LiquidityProvision = psValue
                Case 9703
                    Sides.GetActive(piTag).CommodityDerivIndicator = psValue
                Case 9704
                    Sides.GetActive(piTag).InvestmentDecision = psValue
                Case 9705
                    Sides.GetActive(piTag).ExecutionDecision = psValue
                Case 9706
                    Sides.GetActive(piTag).ClientIDCode = psValue
                Case 9707
                    Sides.GetActive(piTag).MiFIDID = psValue

                Case 9211
                    Sides.GetActive(piTag).RFQQuantity = psValue
                Case 9214
                    Sides.GetActive(piTag).RFQPrice = psValue

                Case 9821
                    Sides.GetActive(piTag).SelfMatchPreventionID = psValue
                Case 9822
                    Sides.GetActive(piTag).SelfMatchPreventionInstruction = psValue
                Case 1028
                    Sides.GetActive(piTag).ManualOrderIndicator = psValue

                ' HedgeOnly and BypassMQR belong to the whole cross, not to a side, even though
                ' these cases sit among the side-level ones.
                Case 9033
                    HedgeOnly = psValue
                Case 9035
                    BypassMQR = psValue

                ' Leg tags go to Legs through its own GetActive, independent of which side is
                ' active. This matches the writer, which puts the leg group after all sides.
                Case 609
                    Legs.GetActive(piTag).LegSecurityType = psValue
                Case 600
                    Legs.GetActive(piTag).LegSymbol = psValue
                Case 602
                    Legs.GetActive(piTag).LegSecurityID = psValue
                Case 603
                    Legs.GetActive(piTag).LegSecurityIDSource = psValue
                Case 613
                    Legs.GetActive(piTag).LegOptAttribute = psValue
                Case 687
                    Legs.GetActive(piTag).LegRatioQty = psValue
                Case 566
                    Legs.GetActive(piTag).LegPrice = psValue
                Case 9122
                    Legs.GetActive(piTag).LegMemoField = psValue

                ' Group count tags are accepted and fall through to res = True without changing
                ' any field.
                Case 552, 555    ' handle groups
                ' An unknown tag returns False at once and skips the res = True assignment after
                ' the Select.
                Case Else : Return False
            End Select
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Builds an element named after MessageType that holds the base attributes and this message's
    ''' fields as attributes. It reads the same fields as BuildMessageBytes but does not depend on
    ''' the message version.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim msgNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        ' add our parent attributes
        SaveBaseAttributes(msgNode)

        XMLUtil.SaveAttribute(msgNode, "CrossID", CrossID)
        XMLUtil.SaveAttribute(msgNode, "CrossType", CrossType)
        XMLUtil.SaveAttribute(msgNode, "TrdType", TrdType)
        XMLUtil.SaveAttribute(msgNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(msgNode, "HedgeOnly", HedgeOnly)
        XMLUtil.SaveAttribute(msgNode, "BypassMQR", BypassMQR)
        XMLUtil.SaveAttribute(msgNode, "TransactDetails", TransactDetails)
        XMLUtil.SaveAttribute(msgNode, "BenchmarkPrice", BenchmarkPrice)
        XMLUtil.SaveAttribute(msgNode, "BenchmarkPriceType", BenchmarkPriceType)

        ' Each side's values are saved as attributes directly on the message element, with the
        ' same attribute names for every side, and no child node is created per side. Alloc
        ' entries are not written at all. The side attributes also differ from the tag layout:
        ' they add fields such as Account, SecurityID and StopPx, and leave out ClientID, the
        ' OnBehalfOf fields, the clearing fields and RFQQuantity.
        For Each fixOrder In Sides
            XMLUtil.SaveAttribute(msgNode, "ClOrdID", fixOrder.ClOrdID)
            XMLUtil.SaveAttribute(msgNode, "Account", fixOrder.Account)
            XMLUtil.SaveAttribute(msgNode, "Side", fixOrder.Side)
            XMLUtil.SaveAttribute(msgNode, "PositionEffect", fixOrder.PositionEffect)
            XMLUtil.SaveAttribute(msgNode, "OrderQty", fixOrder.OrderQty)
            XMLUtil.SaveAttribute(msgNode, "SecurityID", fixOrder.SecurityID)
            XMLUtil.SaveAttribute(msgNode, "Symbol", fixOrder.Symbol)
            XMLUtil.SaveAttribute(msgNode, "SecurityExchange", fixOrder.SecurityExchange)
            XMLUtil.SaveAttribute(msgNode, "SecurityType", fixOrder.SecurityType)
            XMLUtil.SaveAttribute(msgNode, "SecurityDesc", fixOrder.SecurityDesc)
            XMLUtil.SaveAttribute(msgNode, "PutOrCall", fixOrder.PutOrCall)
            XMLUtil.SaveAttribute(msgNode, "StrikePrice", fixOrder.StrikePrice)
            XMLUtil.SaveAttribute(msgNode, "MaturityMonthYear", fixOrder.MaturityMonthYear)
            XMLUtil.SaveAttribute(msgNode, "MinQty", fixOrder.MinQty)
            XMLUtil.SaveAttribute(msgNode, "MaxShow", fixOrder.MaxShow)
            XMLUtil.SaveAttribute(msgNode, "OrdType", fixOrder.OrdType)
            XMLUtil.SaveAttribute(msgNode, "Price", fixOrder.Price)
            XMLUtil.SaveAttribute(msgNode, "CustOrderHandlingInst", fixOrder.CustOrderHandlingInst)
            XMLUtil.SaveAttribute(msgNode, "PriceType", fixOrder.PriceType)
            XMLUtil.SaveAttribute(msgNode, "StopPx", fixOrder.StopPx)
            XMLUtil.SaveAttribute(msgNode, "TimeInForce", fixOrder.TimeInForce)
            XMLUtil.SaveAttribute(msgNode, "MemoField", fixOrder.MemoField)
            XMLUtil.SaveAttribute(msgNode, "HandlInst", fixOrder.HandlInst)
            XMLUtil.SaveAttribute(msgNode, "TransactTime", fixOrder.TransactTime)
            XMLUtil.SaveAttribute(msgNode, "OpenClose", fixOrder.OpenClose)
            XMLUtil.SaveAttribute(msgNode, "CustomerOrFirm", fixOrder.CustomerOrFirm)
            XMLUtil.SaveAttribute(msgNode, "TrailingDelta", fixOrder.TrailingDelta)
            XMLUtil.SaveAttribute(msgNode, "TriggerPrice", fixOrder.TriggerPrice)
            XMLUtil.SaveAttribute(msgNode, "ActivationType", fixOrder.ActivationType)
            XMLUtil.SaveAttribute(msgNode, "ActivationValue", fixOrder.ActivationValue)

            XMLUtil.SaveAttribute(msgNode, "DirectElectronicAccess", fixOrder.DirectElectronicAccess)
            XMLUtil.SaveAttribute(msgNode, "TradingCapacity", fixOrder.TradingCapacity)
            XMLUtil.SaveAttribute(msgNode, "LiquidityProvision", fixOrder.LiquidityProvision)
            XMLUtil.SaveAttribute(msgNode, "CommodityDerivIndicator", fixOrder.CommodityDerivIndicator)
            XMLUtil.SaveAttribute(msgNode, "InvestmentDecision", fixOrder.InvestmentDecision)
            XMLUtil.SaveAttribute(msgNode, "ExecutionDecision", fixOrder.ExecutionDecision)
            XMLUtil.SaveAttribute(msgNode, "ClientIDCode", fixOrder.ClientIDCode)
            XMLUtil.SaveAttribute(msgNode, "MiFIDID", fixOrder.MiFIDID)
            XMLUtil.SaveAttribute(msgNode, "RFQPrice", fixOrder.RFQPrice)

            XMLUtil.SaveAttribute(msgNode, "SelfMatchPreventionID", fixOrder.SelfMatchPreventionID)
            XMLUtil.SaveAttribute(msgNode, "SelfMatchPreventionInstruction", fixOrder.SelfMatchPreventionInstruction)
            XMLUtil.SaveAttribute(msgNode, "ManualOrderIndicator", fixOrder.ManualOrderIndicator)
        Next

        ' Each leg writes its own XML onto the message element through FIXLeg.AddMessageXML, after
        ' all the side attributes.
        For Each leg In Legs
            leg.AddMessageXML(msgNode)
        Next
        ' Returns only the element's markup. The XmlDocument serves just to create the node.
        Return msgNode.OuterXml
    End Function

End Class
