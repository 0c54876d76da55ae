' Represents a don't-know-trade notice as a flat record of 25 string fields covering the order and
' execution references, the instrument description, side, quantities, price and free text. Each
' field maps one to one to a FIX tag and to an XML attribute of the same name, and there are no
' repeating groups. BuildMessageBytes writes the tags after the base text, but only for the single
' MessageVersion listed in its Select. ParseTag fills fields from tags the base does not claim,
' and BuildMessageXML writes every field as an attribute regardless of version. The three methods
' list the fields in the same order, which makes it easy to check that a field exists in all of
' them.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXDontKnowTrade
    Inherits MsgFIXBase

    ''' <summary>
    ''' All 25 fields are plain strings holding the tag text as received. Quantities and prices such
    ''' as OrderQty, LastQty, LastPx and StrikePrice are not parsed into numbers, so their
    ''' formatting passes through unchanged in both directions.
    ''' </summary>
    Public OrderID As String
    Public ExecID As String
    Public DKReason As String
    Public ExDestination As String
    Public Symbol As String
    Public SymbolSfx As String
    Public SecurityID As String
    Public SecurityIDSource As String
    Public Product As String
    Public CFICode As String
    Public SecurityType As String
    Public MaturityMonthYear As String
    Public MaturityDate As String
    Public CountryOfIssue As String
    Public StrikePrice As String
    Public OptAttribute As String
    Public ContractMultiplier As String
    Public SettlMethod As String
    Public SecurityExchange As String
    Public SecurityDesc As String
    Public Side As String
    Public OrderQty As String
    Public LastQty As String
    Public LastPx As String
    Public Text As String


    Public Sub New()
        ' Registered under the Order category, whereas the confirmation acknowledgement and email
        ' messages use Misc.
        MyBase.New(MessageType.FIXDontKnowTrade, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXDontKnowTrade, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#Region " Overloaded Functions "

    Protected Overrides Sub InitMessageData()
        ' After the base reset, every field is set to an empty string, so AddTag and SaveAttribute
        ' receive "" rather than Nothing for fields the caller never filled.
        BaseInitMessageData()
        OrderID = ""
        ExecID = ""
        DKReason = ""
        ExDestination = ""
        Symbol = ""
        SymbolSfx = ""
        SecurityID = ""
        SecurityIDSource = ""
        Product = ""
        CFICode = ""
        SecurityType = ""
        MaturityMonthYear = ""
        MaturityDate = ""
        CountryOfIssue = ""
        StrikePrice = ""
        OptAttribute = ""
        ContractMultiplier = ""
        SettlMethod = ""
        SecurityExchange = ""
        SecurityDesc = ""
        Side = ""
        OrderQty = ""
        LastQty = ""
        LastPx = ""
        Text = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage())
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.Fidessa
                ' The 25 tags are written in a fixed order, each passed to AddTag with False as
                ' the last argument. Adding a field means adding it here, in ParseTag and in
                ' BuildMessageXML, so that the three stay in step.
                AddTag(lsbMessageData, FIXUtil.FIXTAG.OrderID, OrderID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ExecID, ExecID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.DKReason, DKReason, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ExDestination, ExDestination, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.Symbol, Symbol, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SymbolSfx, SymbolSfx, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityID, SecurityID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityIDSource, SecurityIDSource, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.Product, Product, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.CFICode, CFICode, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityType, SecurityType, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.MaturityMonthYear, MaturityMonthYear, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.MaturityDate, MaturityDate, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.CountryOfIssue, CountryOfIssue, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.StrikePrice, StrikePrice, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.OptAttribute, OptAttribute, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ContractMultiplier, ContractMultiplier, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SettlMethod, SettlMethod, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityExchange, SecurityExchange, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityDesc, SecurityDesc, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.Side, Side, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.OrderQty, OrderQty, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.LastQty, LastQty, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.LastPx, LastPx, False)
                AddTag(lsbMessageData, FIXUtil.FIXTag.Text, Text, False)

        End Select

        ' Encoding happens once the whole string is assembled. Characters outside ASCII, for
        ' example in SecurityDesc or Text, become '?' in the returned bytes.
        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Tags the base accepts stop here with True. Every remaining match overwrites its field,
        ' so if a tag arrives twice only the last value is kept.
        If MyBase.ParseTag(piTag, psValue) = True Then Return True
        Select Case piTag
            Case FIXUtil.FIXTAG.OrderID
                OrderID = psValue
            Case FIXUtil.FIXTAG.ExecID
                ExecID = psValue
            Case FIXUtil.FIXTAG.DKReason
                DKReason = psValue
            Case FIXUtil.FIXTAG.ExDestination
                ExDestination = psValue
            Case FIXUtil.FIXTAG.Symbol
                Symbol = psValue
            Case FIXUtil.FIXTAG.SymbolSfx
                SymbolSfx = psValue
            Case FIXUtil.FIXTAG.SecurityID
                SecurityID = psValue
            Case FIXUtil.FIXTAG.SecurityIDSource
                SecurityIDSource = psValue
            Case FIXUtil.FIXTAG.Product
                Product = psValue
            Case FIXUtil.FIXTAG.CFICode
                CFICode = psValue
            Case FIXUtil.FIXTAG.SecurityType
                SecurityType = psValue
            Case FIXUtil.FIXTAG.MaturityMonthYear
                MaturityMonthYear = psValue
            Case FIXUtil.FIXTAG.MaturityDate
                MaturityDate = psValue
            Case FIXUtil.FIXTAG.CountryOfIssue
                CountryOfIssue = psValue
            Case FIXUtil.FIXTAG.StrikePrice
                StrikePrice = psValue
            Case FIXUtil.FIXTAG.OptAttribute
                OptAttribute = psValue
            Case FIXUtil.FIXTAG.ContractMultiplier
                ContractMultiplier = psValue
            Case FIXUtil.FIXTAG.SettlMethod
                SettlMethod = psValue
            Case FIXUtil.FIXTAG.SecurityExchange
                SecurityExchange = psValue
            Case FIXUtil.FIXTAG.SecurityDesc
                SecurityDesc = psValue
            Case FIXUtil.FIXTAG.Side
                Side = psValue
            Case FIXUtil.FIXTAG.OrderQty
                OrderQty = psValue
            Case FIXUtil.FIXTAG.LastQty
                LastQty = psValue
            Case FIXUtil.FIXTAG.LastPx
                LastPx = psValue
            Case FIXUtil.FIXTag.Text
                Text = psValue
            ' Unknown tags return False so the caller can see they were not consumed by this
            ' message or its base.
            Case Else
                Return False

        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument
        ' The root element is named after MessageType. Every field becomes an attribute on it,
        ' passed False as the last SaveAttribute argument, in the same order as BuildMessageBytes.
        Dim loRoot As System.Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        SaveBaseAttributes(loRoot)
        XMLUtil.SaveAttribute(loRoot, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(loRoot, "ExecID", ExecID, False)
        XMLUtil.SaveAttribute(loRoot, "DKReason", DKReason, False)
        XMLUtil.SaveAttribute(loRoot, "ExDestination", ExDestination, False)
        XMLUtil.SaveAttribute(loRoot, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(loRoot, "SymbolSfx", SymbolSfx, False)
        XMLUtil.SaveAttribute(loRoot, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(loRoot, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(loRoot, "Product", Product, False)
        XMLUtil.SaveAttribute(loRoot, "CFICode", CFICode, False)
        XMLUtil.SaveAttribute(loRoot, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(loRoot, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(loRoot, "MaturityDate", MaturityDate, False)
        XMLUtil.SaveAttribute(loRoot, "CountryOfIssue", CountryOfIssue, False)
        XMLUtil.SaveAttribute(loRoot, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(loRoot, "OptAttribute", OptAttribute, False)
        XMLUtil.SaveAttribute(loRoot, "ContractMultiplier", ContractMultiplier, False)
        XMLUtil.SaveAttribute(loRoot, "SettlMethod", SettlMethod, False)
        XMLUtil.SaveAttribute(loRoot, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(loRoot, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(loRoot, "Side", Side, False)
        XMLUtil.SaveAttribute(loRoot, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(loRoot, "LastQty", LastQty, False)
        XMLUtil.SaveAttribute(loRoot, "LastPx", LastPx, False)
        XMLUtil.SaveAttribute(loRoot, "Text", Text, False)
        Return loRoot.OuterXml
    End Function

#End Region

End Class
