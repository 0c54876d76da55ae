' Holds an account report as plain strings plus a list of account groups, and converts it between
' three forms. ParseTag fills the fields from tag/value pairs, BuildMessageBytes writes them back
' as tagged ASCII text, and BuildMessageXML renders them as attributes of one XML element with one
' child per group. The fields are the only state these methods share. Each method lists the same
' tags in the same order, so a new field has to be added to all three and to InitMessageData. The
' three small classes at the top each append one child element holding their two strings to a
' given node.
Imports System.Xml
Imports FIXUtil

''' <summary>
''' Two strings that AddMessageXML writes out as a "VWAP" element; both start as empty strings, not
''' Nothing.
''' </summary>
Public Class FIXVWAP
  Public Time As String = ""
  Public VWAP As String = ""

  ''' <summary>
  ''' poRoot must belong to a document, because the new element is created through
  ''' poRoot.OwnerDocument. An XmlDocument passed in directly has no OwnerDocument, and the call
  ''' then fails.
  ''' </summary>
  Public Sub AddMessageXML(ByVal poRoot As XmlNode)
    ' The element is created with no namespace and is appended at the end of poRoot's existing
    ' children.
    Dim poRootNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "VWAP", "")
    poRoot.AppendChild(poRootNode)

    XMLUtil.SaveAttribute(poRootNode, "Time", Me.Time)
    XMLUtil.SaveAttribute(poRootNode, "VWAP", Me.VWAP)
  End Sub
End Class

''' <summary>
''' Same pattern as FIXVWAP: two strings written as attributes of a "ValueCheck" child element.
''' </summary>
Public Class FIXValueCheck

  Public ValueCheckType As String = ""
  Public ValueCheckAction As String = ""
  Public Sub AddMessageXML(ByVal poRoot As XmlNode)
    Dim poRootNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "ValueCheck", "")
    poRoot.AppendChild(poRootNode)

    XMLUtil.SaveAttribute(poRootNode, "ValueCheckType", Me.ValueCheckType)
    XMLUtil.SaveAttribute(poRootNode, "ValueCheckAction", Me.ValueCheckAction)
  End Sub
End Class

''' <summary>
''' Same pattern again, producing an "UnderlyingStip" child element with two attributes.
''' </summary>
Public Class FIXUnderlyingStip
  Public UnderlyingStipType As String = ""
  Public UnderlyingStipValue As String = ""
  Public Sub AddMessageXML(ByVal poRoot As XmlNode)
    Dim poRootNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "UnderlyingStip", "")
    poRoot.AppendChild(poRootNode)

    XMLUtil.SaveAttribute(poRootNode, "UnderlyingStipType", Me.UnderlyingStipType)
    XMLUtil.SaveAttribute(poRootNode, "UnderlyingStipValue", Me.UnderlyingStipValue)
  End Sub
End Class

''' <summary>
''' Account report message in the Order category. Values are kept as the raw text received or
''' assigned, and nothing is converted to numbers, so a balance such as "1250.50" is sent back
''' exactly as stored.
''' </summary>
Public Class MsgFIXAccountReport
  Inherits MsgFIXBase

#Region "MESSAGE VARIABLES"

  Public Account As String
  Public Currency As String
  Public RptSeq As String
  Public UnsolicitedIndicator As String
  Public TotNumReports As String
  Public CycleID As String
  Public AdminAction As String
  Public AccountName As String
  Public FirmCode As String
  Public OfficeCode As String
  Public SalesCode As String
  Public TotalEndingCashBalance As String
  Public LastRptRequested As String
  Public PurchasingPower As String
  Public InitialMargin As String
  Public MaintenanceMargin As String
  Public InitialMarginNominal As String
  Public MaintenanceMarginNominal As String
  Public SecuritiesOnDeposit As String
  Public InitialMarginIncludingOrders As String
  Public MaintenanceMarginIncludingOrders As String
  Public IntradayCommissionsApplied As String
  Public IntradayFeesApplied As String
  Public NetCashOperations As String
  Public StartOfDayNetLiquidationValue As String
  Public MarginCredit As String
  Public TradingEnabledFlag As String
  Public RiskMonitoringFlag As String
  Public PNTEnabledFlag As String
  ''' <summary>
  ''' Repeating group of per-group margin values. On receive it is filled entry by entry through
  ''' GetActive; on send it is written after tag 31000.
  ''' </summary>
  Public AccountGroups As GroupList(Of FIXAccountGroup)

  ''' <summary>
  ''' These fields have no descriptive names, and each one maps to the tag with the same digits; for
  ''' example, QST30042 is read from and written to tag 30042.
  ''' </summary>
  Public QST30042 As String
  Public QST30043 As String
  Public QST30044 As String
  Public QST30119 As String
  Public QST30120 As String
  Public QST31025 As String
  Public QST30035 As String
  Public QST31042 As String
  Public QST31043 As String

#End Region 'MESSAGE VARIABLES

#Region "NEW and INIT"

  ''' <summary>
  ''' Creates an empty outgoing report; the fields are then set by the caller before the message is
  ''' built.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.FIXAccountReport, MessageCategory.Order)
  End Sub

  ''' <summary>
  ''' Hands the version and raw bytes to MsgFIXBase, which decides how the incoming data is decoded.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXAccountReport, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Base fields are reset first, then the report fields are set to empty strings, so AddTag and
  ''' SaveAttribute receive "" rather than Nothing for them.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    Account = ""
    Currency = ""
    RptSeq = ""
    UnsolicitedIndicator = ""
    TotNumReports = ""
    CycleID = ""
    AdminAction = ""
    AccountName = ""
    FirmCode = ""
    OfficeCode = ""
    SalesCode = ""
    TotalEndingCashBalance = ""
    LastRptRequested = ""
    PurchasingPower = ""
    InitialMargin = ""
    MaintenanceMargin = ""
    InitialMarginNominal = ""
    MaintenanceMarginNominal = ""
    SecuritiesOnDeposit = ""
    InitialMarginIncludingOrders = ""
    MaintenanceMarginIncludingOrders = ""
    IntradayCommissionsApplied = ""
    IntradayFeesApplied = ""
    NetCashOperations = ""
    StartOfDayNetLiquidationValue = ""
    MarginCredit = ""
    TradingEnabledFlag = ""
    RiskMonitoringFlag = ""
    PNTEnabledFlag = ""
    ' A fresh list replaces any earlier one, so groups from a previous fill are discarded rather
    ' than appended to.
    AccountGroups = New GroupList(Of FIXAccountGroup)
    QST30042 = ""
    QST30043 = ""
    QST30044 = ""
    QST30119 = ""
    QST30120 = ""
    QST31025 = ""
  End Sub

#End Region 'NEW and INIT

#Region "SEND"

  ''' <summary>
  ''' Builds the wire form by appending this message's tags after the base message text, then
  ''' encodes the whole string as bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oBuf As New System.Text.StringBuilder
    ' The base part comes first, so every report begins with the fields MsgFIXBase writes.
    oBuf.Append(BaseBuildMessage)

    ' Only the QST version adds report tags. Any other MessageVersion yields just the base message
    ' text, with no account data.
    Select Case CType(Me.MessageVersion, FixMessageVersion)
      Case FixMessageVersion.QST
      ' Account and UnsolicitedIndicator are the only top-level fields passed False as AddTag's
      ' last argument; every other field here passes True.
      AddTag(oBuf, "1", Me.Account, False)
      AddTag(oBuf, "15", Me.Currency, True)
      AddTag(oBuf, "83", Me.RptSeq, True)
      AddTag(oBuf, "325", Me.UnsolicitedIndicator, False)
      AddTag(oBuf, "911", Me.TotNumReports, True)
      AddTag(oBuf, "31030", Me.CycleID, True)
      AddTag(oBuf, "30010", Me.AdminAction, True)
      AddTag(oBuf, "20010", Me.AccountName, True)
      AddTag(oBuf, "30025", Me.FirmCode, True)
      AddTag(oBuf, "30026", Me.OfficeCode, True)
      AddTag(oBuf, "30027", Me.SalesCode, True)
      AddTag(oBuf, "20020", Me.TotalEndingCashBalance, True)
      AddTag(oBuf, "912", Me.LastRptRequested, True)
      AddTag(oBuf, "30016", Me.PurchasingPower, True)
      AddTag(oBuf, "20015", Me.InitialMargin, True)
      AddTag(oBuf, "20016", Me.MaintenanceMargin, True)

      AddTag(oBuf, "30117", Me.InitialMarginNominal, True)
      AddTag(oBuf, "30118", Me.MaintenanceMarginNominal, True)
      AddTag(oBuf, "30022", Me.SecuritiesOnDeposit, True)
      AddTag(oBuf, "30023", Me.InitialMarginIncludingOrders, True)
      AddTag(oBuf, "30024", Me.MaintenanceMarginIncludingOrders, True)
      AddTag(oBuf, "30030", Me.IntradayCommissionsApplied, True)
      AddTag(oBuf, "30031", Me.IntradayFeesApplied, True)
      AddTag(oBuf, "30032", Me.NetCashOperations, True)
      AddTag(oBuf, "30033", Me.StartOfDayNetLiquidationValue, True)
      AddTag(oBuf, "30034", Me.MarginCredit, True)
      AddTag(oBuf, "30036", Me.TradingEnabledFlag, True)
      AddTag(oBuf, "30037", Me.RiskMonitoringFlag, True)
      AddTag(oBuf, "30038", Me.PNTEnabledFlag, True)

      ' Account groups
      If Me.AccountGroups.Count > 0 Then
        ' The count tag is written only when groups exist and always precedes the entries. With
        ' two groups the order is 31000=2, then tags 31001 through 31024 for the first group, then
        ' the same tags for the second.
        AddTag(oBuf, "31000", CStr(Me.AccountGroups.Count), False)
        For Each oGroup As FIXAccountGroup In Me.AccountGroups
          ' Tag 31001 opens each entry, so a reader can tell where one group ends and the next
          ' begins.
          AddTag(oBuf, "31001", oGroup.GroupID, True)
          AddTag(oBuf, "31002", oGroup.GroupName, True)
          AddTag(oBuf, "31003", oGroup.IsSplitRatio, True)
          AddTag(oBuf, "31004", oGroup.AccountSplitRatioPercent, True)
          AddTag(oBuf, "31005", oGroup.AccountSplitRatioBalance, True)
          AddTag(oBuf, "31015", oGroup.GroupInitialMargin, True)
          AddTag(oBuf, "31016", oGroup.GroupMaintenanceMargin, True)
          AddTag(oBuf, "31017", oGroup.GroupInitialMarginNominal, True)
          AddTag(oBuf, "31018", oGroup.GroupMaintenanceMarginNominal, True)
          AddTag(oBuf, "31023", oGroup.GroupInitialMarginIncludingOrders, True)
          AddTag(oBuf, "31024", oGroup.GroupMaintenanceMarginIncludingOrders, True)
        Next
      End If

      ' These tags follow the group block, and ParseTag handles them by tag number, so their
      ' position does not affect reading.
      AddTag(oBuf, "30042", Me.QST30042, True)
      AddTag(oBuf, "30043", Me.QST30043, True)
      AddTag(oBuf, "30044", Me.QST30044, True)
      AddTag(oBuf, "30119", Me.QST30119, True)
      AddTag(oBuf, "30120", Me.QST30120, True)
      AddTag(oBuf, "31025", Me.QST31025, True)
      AddTag(oBuf, "30035", Me.QST30035, True)
      AddTag(oBuf, "31042", Me.QST31042, True)
      AddTag(oBuf, "31043", Me.QST31043, True)
    End Select

    ' Encoding.ASCII turns any character outside 7-bit ASCII into "?", so names with accented
    ' letters do not survive the round trip.
    Return Text.Encoding.ASCII.GetBytes(oBuf.ToString)
  End Function

#End Region 'SEND

#Region "RECEIVE"

  ''' <summary>
  ''' Parse one tag, may be overridden by class to handle class-specific tags
  ''' </summary>
  ''' <param name="piTag"></param>
  ''' <param name="psValue"></param>
  ''' <returns>false if not a known tag, true if handled</returns>
  ''' <remarks></remarks>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    ' The base class gets each tag first. A tag it accepts never reaches the cases below, even
    ' when the number also appears here.
    If MyBase.ParseTag(piTag, psValue) Then Return True
    ' Each known tag overwrites its field, so a repeated tag leaves the last value received.
    Select Case piTag
      Case 1 : Me.Account = psValue
      Case 15 : Me.Currency = psValue
      Case 83 : Me.RptSeq = psValue
      Case 325 : Me.UnsolicitedIndicator = psValue
      Case 911 : Me.TotNumReports = psValue
      Case 31030 : Me.CycleID = psValue
      Case 30010 : Me.AdminAction = psValue
      Case 20010 : Me.AccountName = psValue
      Case 30025 : Me.FirmCode = psValue
      Case 30026 : Me.OfficeCode = psValue
      Case 30027 : Me.SalesCode = psValue
      Case 20020 : Me.TotalEndingCashBalance = psValue
      Case 912 : Me.LastRptRequested = psValue
      Case 30016 : Me.PurchasingPower = psValue
      Case 20015 : Me.InitialMargin = psValue
      Case 20016 : Me.MaintenanceMargin = psValue

      Case 30117 : Me.InitialMarginNominal = psValue
      Case 30118 : Me.MaintenanceMarginNominal = psValue
      Case 30022 : Me.SecuritiesOnDeposit = psValue
      Case 30023 : Me.InitialMarginIncludingOrders = psValue
      Case 30024 : Me.MaintenanceMarginIncludingOrders = psValue
      Case 30030 : Me.IntradayCommissionsApplied = psValue
      Case 30031 : Me.IntradayFeesApplied = psValue
      Case 30032 : Me.NetCashOperations = psValue
      Case 30033 : Me.StartOfDayNetLiquidationValue = psValue
      Case 30034 : Me.MarginCredit = psValue
      Case 30036 : Me.TradingEnabledFlag = psValue
      Case 30037 : Me.RiskMonitoringFlag = psValue
      Case 30038 : Me.PNTEnabledFlag = psValue

      ' The group count is accepted so that it is not reported as unknown, but its value is
      ' dropped. The list's size comes only from the entries GetActive returns for the tags below.
      Case 31000 ' Account Groups
      ' GetActive is given the tag number and returns the group entry that this value belongs to.
      Case 31001 : Me.AccountGroups.GetActive(piTag).GroupID = psValue
      Case 31002 : Me.AccountGroups.GetActive(piTag).GroupName = psValue
      Case 31003 : Me.AccountGroups.GetActive(piTag).IsSplitRatio = psValue
      Case 31004 : Me.AccountGroups.GetActive(piTag).AccountSplitRatioPercent = psValue
      Case 31005 : Me.AccountGroups.GetActive(piTag).AccountSplitRatioBalance = psValue
      Case 31015 : Me.AccountGroups.GetActive(piTag).GroupInitialMargin = psValue
      Case 31016 : Me.AccountGroups.GetActive(piTag).GroupMaintenanceMargin = psValue
      Case 31017 : Me.AccountGroups.GetActive(piTag).GroupInitialMarginNominal = psValue
      Case 31018 : Me.AccountGroups.GetActive(piTag).GroupMaintenanceMarginNominal = psValue
      Case 31023 : Me.AccountGroups.GetActive(piTag).GroupInitialMarginIncludingOrders = psValue
      Case 31024 : Me.AccountGroups.GetActive(piTag).GroupMaintenanceMarginIncludingOrders = psValue

      Case 30042 : Me.QST30042 = psValue
      Case 30043 : Me.QST30043 = psValue
      Case 30044 : Me.QST30044 = psValue
      Case 30119 : Me.QST30119 = psValue
      Case 30120 : Me.QST30120 = psValue
      Case 31025 : Me.QST31025 = psValue
      Case 30035 : Me.QST30035 = psValue
      Case 31042 : Me.QST31042 = psValue
      Case 31043 : Me.QST31043 = psValue

      ' False tells the caller that neither the base class nor this class knows the tag.
      Case Else : Return False
    End Select

    ' Every case that matched, including the ignored count tag, reports the tag as handled.
    Return True
  End Function

#End Region 'RECEIVE

#Region "XML"

  ''' <summary>
  ''' Produces a single element whose attributes are the report fields and whose children are the
  ''' account groups. Unlike BuildMessageBytes, it runs whatever the MessageVersion.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    ' Root element
    Dim oDoc As New XmlDocument
    ' The root element takes its name from the message type, and a new XmlDocument is created on
    ' each call.
    Dim oRootNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    oDoc.AppendChild(oRootNode)
    SaveBaseAttributes(oRootNode)

    ' Message variables
    XMLUtil.SaveAttribute(oRootNode, "Account", Me.Account)
    XMLUtil.SaveAttribute(oRootNode, "Currency", Me.Currency)
    XMLUtil.SaveAttribute(oRootNode, "RptSeq", Me.RptSeq)
    XMLUtil.SaveAttribute(oRootNode, "UnsolicitedIndicator", Me.UnsolicitedIndicator)
    XMLUtil.SaveAttribute(oRootNode, "TotNumReports", Me.TotNumReports)
    XMLUtil.SaveAttribute(oRootNode, "CycleID", Me.CycleID)
    XMLUtil.SaveAttribute(oRootNode, "AdminAction", Me.AdminAction)
    XMLUtil.SaveAttribute(oRootNode, "AccountName", Me.AccountName)
    XMLUtil.SaveAttribute(oRootNode, "FirmCode", Me.FirmCode)
    XMLUtil.SaveAttribute(oRootNode, "OfficeCode", Me.OfficeCode)
    XMLUtil.SaveAttribute(oRootNode, "SalesCode", Me.SalesCode)
    XMLUtil.SaveAttribute(oRootNode, "TotalEndingCashBalance", Me.TotalEndingCashBalance)
    XMLUtil.SaveAttribute(oRootNode, "LastRptRequested", Me.LastRptRequested)
    XMLUtil.SaveAttribute(oRootNode, "PurchasingPower", Me.PurchasingPower)
    XMLUtil.SaveAttribute(oRootNode, "InitialMargin", Me.InitialMargin)
    XMLUtil.SaveAttribute(oRootNode, "MaintenanceMargin", Me.MaintenanceMargin)

    XMLUtil.SaveAttribute(oRootNode, "InitialMarginNominal", Me.InitialMarginNominal)
    XMLUtil.SaveAttribute(oRootNode, "MaintenanceMarginNominal", Me.MaintenanceMarginNominal)
    XMLUtil.SaveAttribute(oRootNode, "SecuritiesOnDeposit", Me.SecuritiesOnDeposit)
    XMLUtil.SaveAttribute(oRootNode, "InitialMarginIncludingOrders", Me.InitialMarginIncludingOrders)
    XMLUtil.SaveAttribute(oRootNode, "MaintenanceMarginIncludingOrders", Me.MaintenanceMarginIncludingOrders)
    XMLUtil.SaveAttribute(oRootNode, "IntradayCommissionsApplied", Me.IntradayCommissionsApplied)
    XMLUtil.SaveAttribute(oRootNode, "IntradayFeesApplied", Me.IntradayFeesApplied)
    XMLUtil.SaveAttribute(oRootNode, "NetCashOperations", Me.NetCashOperations)
    XMLUtil.SaveAttribute(oRootNode, "StartOfDayNetLiquidationValue", Me.StartOfDayNetLiquidationValue)
    XMLUtil.SaveAttribute(oRootNode, "MarginCredit", Me.MarginCredit)
    XMLUtil.SaveAttribute(oRootNode, "TradingEnabledFlag", Me.TradingEnabledFlag)
    XMLUtil.SaveAttribute(oRootNode, "RiskMonitoringFlag", Me.RiskMonitoringFlag)
    XMLUtil.SaveAttribute(oRootNode, "PNTEnabledFlag", Me.PNTEnabledFlag)

    ' Each group appends its own child element; the root already belongs to oDoc, which the child
    ' node needs.
    For Each group As FIXAccountGroup In Me.AccountGroups
      group.AddMessageXML(oRootNode)
    Next

    ' These are still attributes of the root; adding them after the children does not change where
    ' attributes appear in the output.
    XMLUtil.SaveAttribute(oRootNode, "QST30042", Me.QST30042)
    XMLUtil.SaveAttribute(oRootNode, "QST30043", Me.QST30043)
    XMLUtil.SaveAttribute(oRootNode, "QST30044", Me.QST30044)
    XMLUtil.SaveAttribute(oRootNode, "QST30119", Me.QST30119)
    XMLUtil.SaveAttribute(oRootNode, "QST30120", Me.QST30120)
    XMLUtil.SaveAttribute(oRootNode, "QST31025", Me.QST31025)
    XMLUtil.SaveAttribute(oRootNode, "QST30035", Me.QST30035)
    XMLUtil.SaveAttribute(oRootNode, "QST31042", Me.QST31042)
    XMLUtil.SaveAttribute(oRootNode, "QST31043", Me.QST31043)

    ' Only the root element's markup is returned, so the result has no XML declaration.
    Return oRootNode.OuterXml
  End Function

#End Region 'XML

End Class
