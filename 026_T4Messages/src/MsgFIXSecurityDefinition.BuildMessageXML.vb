' Serializes a security definition message to an XML string. A new XmlDocument gets one root
' element named after MessageType. Base attributes are written first, then each field of this
' message as an attribute. The Symbol member then adds its own content to the same root. The
' result is the root element's OuterXml, so no XML declaration is included.
Imports System
Imports System.Xml

Partial Public Class MsgFIXSecurityDefinition
    Inherits MsgFIXBase


    Protected Overrides Function BuildMessageXML() As String
        Dim x As New XmlDocument
        Dim xb As XmlNode
        ' The element name comes from MessageType.ToString(), so the root tag follows the message
        ' type the instance was constructed with, including the type a subclass passes in.
        xb = x.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        x.AppendChild(xb)

        ' Base-class attributes go onto the root before any message-specific ones, so both levels
        ' share the one element.
        SaveBaseAttributes(xb)

        XMLUtil.SaveAttribute(xb, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(xb, "SecurityResponseID", SecurityResponseID)
        XMLUtil.SaveAttribute(xb, "SecurityRequestType", SecurityRequestType)
        XMLUtil.SaveAttribute(xb, "SecurityResponseType", SecurityResponseType)
        XMLUtil.SaveAttribute(xb, "ProductGroupCode", ProductGroupCode, False)
        XMLUtil.SaveAttribute(xb, "NoRpts", NoRpts)
        XMLUtil.SaveAttribute(xb, "ListSeqNo", ListSeqNo)
        XMLUtil.SaveAttribute(xb, "NoRelatdSym", NoRelatdSym)
        XMLUtil.SaveAttribute(xb, "LastUpdateTime", LastUpdateTime)
        XMLUtil.SaveAttribute(xb, "ReturnCode", ReturnCode)
        XMLUtil.SaveAttribute(xb, "RejectReasonCode", RejectReasonCode)
        XMLUtil.SaveAttribute(xb, "NumberOfSecurities", NumberOfSecurities, False)
        XMLUtil.SaveAttribute(xb, "SecurityStatus", SecurityStatus, False)

        XMLUtil.SaveAttribute(xb, "PrevAdjustedOpenInterest", PrevAdjustedOpenInterest, False)
        XMLUtil.SaveAttribute(xb, "PrevUnadjustedOpenInterest", PrevUnadjustedOpenInterest, False)
        XMLUtil.SaveAttribute(xb, "PriorSettlPrice", PriorSettlPrice, False)
        XMLUtil.SaveAttribute(xb, "PriceDelta", PriceDelta, False)
        XMLUtil.SaveAttribute(xb, "RiskSensitivityFactor", RiskSensitivityFactor, False)
        XMLUtil.SaveAttribute(xb, "PrevSettlPx", PrevSettlPx, False)
        XMLUtil.SaveAttribute(xb, "PrevClosePx", PrevClosePx, False)
        XMLUtil.SaveAttribute(xb, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(xb, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(xb, "Memo", Memo, False)
        XMLUtil.SaveAttribute(xb, "AutoQuoteRequest", AutoQuoteRequest, False)
        XMLUtil.SaveAttribute(xb, "SupportedOrderTypes", SupportedOrderTypes, False)
        XMLUtil.SaveAttribute(xb, "ClientMessageSendingTime", ClientMessageSendingTime, False)
        XMLUtil.SaveAttribute(xb, "OEGINFromMember", OEGINFromMember, False)
        XMLUtil.SaveAttribute(xb, "OEGOUTToME", OEGOUTToME, False)
        XMLUtil.SaveAttribute(xb, "BookINTime", BookINTime, False)
        XMLUtil.SaveAttribute(xb, "BookOUTTime", BookOUTTime, False)
        XMLUtil.SaveAttribute(xb, "OEGINFromME", OEGINFromME, False)
        XMLUtil.SaveAttribute(xb, "ErrorCode", ErrorCode, False)
        XMLUtil.SaveAttribute(xb, "ExDestination", ExDestination, False)
        XMLUtil.SaveAttribute(xb, "MatchType", MatchType, False)
        XMLUtil.SaveAttribute(xb, "TradingCollarVariationType", TradingCollarVariationType, False)
        XMLUtil.SaveAttribute(xb, "TradingCollarVariation", TradingCollarVariation, False)
        XMLUtil.SaveAttribute(xb, "Text", Text, False)


        ' Symbol writes its own data onto the root after every attribute above has been set, so
        ' its output follows the scalar fields.
        Symbol.AddMessageXML(xb)


        ' OuterXml is taken from the root element rather than the document, so the string holds
        ' just the element and its contents.
        Return (xb.OuterXml)

    End Function

End Class
