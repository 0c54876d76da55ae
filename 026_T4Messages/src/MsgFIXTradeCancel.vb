' Holds the fields of a FIX trade-cancel message and converts it between tag=value bytes and an
' XML element. BuildMessageBytes starts from the base header text, appends a body layout chosen by
' MessageVersion, and ASCII-encodes the result. ParseTag is called once per received tag: it
' offers the tag to the base class first, then stores it in the matching field. InitMessageData
' gives every field an empty-string starting value. BuildMessageXML writes the fields as
' attributes whatever the version.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTradeCancel
   Inherits MsgFIXBase

   Public AccountID As String
   Public ExecTransType As String
   Public ExecID As String
   Public ExecRefID As String
   Public OrderID As String
   Public TradeID As String
   Public CtiCode As String
   Public CorrectionNum As String
   Public ClOrdID As String
   Public Symbol As String
   Public MaturityMonthYear As String
   Public MaturityDay As String
   Public Side As String
   Public TradeLiquidityIndicator As String
   Public OrigSession As String
   Public OrigCompID As String
   Public ClearingAccount As String
   Public CorrectedPrice As String
   Public LastShares As String
   Public LastPx As String
   Public OrigTime As String
   Public TransactTime As String
   Public TradeDate
   Public Text As String

   ''' <summary>
   ''' Creates an empty trade cancel in the Order category; the base receives only the type and
   ''' category.
   ''' </summary>
   Public Sub New()
      MyBase.New(MessageType.FIXTradeCancel, MessageCategory.Order)
   End Sub

   ''' <summary>
   ''' Builds the message from received bytes; piMessageVersion goes to the base and later selects
   ''' the body layout in BuildMessageBytes.
   ''' </summary>
   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTradeCancel, MessageCategory.Order, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' The base header fields are reset first, then every body field here, TradeDate included, is
   ''' set to an empty string.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      AccountID = ""
      ExecTransType = ""
      ExecID = ""
      ExecRefID = ""
      OrderID = ""
      TradeID = ""
      CtiCode = ""
      CorrectionNum = ""
      ClOrdID = ""
      Symbol = ""
      MaturityMonthYear = ""
      MaturityDay = ""
      Side = ""
      TradeLiquidityIndicator = ""
      OrigSession = ""
      OrigCompID = ""
      ClearingAccount = ""
      CorrectedPrice = ""
      LastShares = ""
      LastPx = ""
      OrigTime = ""
      TransactTime = ""
      TradeDate = ""
      Text = ""
   End Sub

   ''' <summary>
   ''' The output is the base header from BaseBuildMessage followed by body tags in the order
   ''' written below, which differs between the two layouts.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      ' Only CFEBats and MIAX add body tags; any other MessageVersion yields just the base output.
      Select Case MessageVersion
         ' This layout sends ExecRefID, the maturity fields, DeliverToCompID, ClearingAccount and
         ' CorrectedPrice, but no Account, TradeID or Text.
         Case FixMessageVersion.CFEBats
            AddTag(lsb, FixTags.ExecTransType, ExecTransType)
            AddTag(lsb, FixTags.ExecID, ExecID)
            AddTag(lsb, FixTags.ExecRefID, ExecRefID)
            AddTag(lsb, FixTags.OrderID, OrderID)
            AddTag(lsb, FixTags.ClOrdID, ClOrdID)
            AddTag(lsb, FixTags.Symbol, Symbol)
            AddTag(lsb, FixTags.MaturityMonthYear, MaturityMonthYear)
            AddTag(lsb, FixTags.MaturityDay, MaturityDay)
            AddTag(lsb, FixTags.Side, Side)
            ' The tag number is written as a literal string; the Case 9730 in ParseTag maps the
            ' same number back to TradeLiquidityIndicator.
            AddTag(lsb, "9730", TradeLiquidityIndicator)
            ' DeliverToCompID is not declared in this class, so it is inherited; ParseTag can also
            ' set it from a received message.
            AddTag(lsb, FixTags.DeliverToCompID, DeliverToCompID)
            AddTag(lsb, FixTags.ClearingAccount, ClearingAccount)
            AddTag(lsb, "9620", CorrectedPrice)
            AddTag(lsb, FixTags.LastShares, LastShares)
            AddTag(lsb, FixTags.LastPx, LastPx)
            AddTag(lsb, FixTags.OrigTime, OrigTime)
            AddTag(lsb, FixTags.TransactTime, TransactTime)
         ' MIAX lists its standard tags by FIX tag number up to TradeID, then its custom 9xxx
         ' tags. Most calls pass False as a fourth argument, while Account, Text and the last
         ' three custom tags use the three-argument form.
         Case FixMessageVersion.MIAX
            AddTag(lsb, FixTags.Account, AccountID)
            AddTag(lsb, FixTags.ClOrdID, ClOrdID, False)
            AddTag(lsb, FixTags.ExecID, ExecID, False)
            AddTag(lsb, FixTags.ExecTransType, ExecTransType, False)
            AddTag(lsb, FixTags.LastPx, LastPx, False)
            AddTag(lsb, FixTags.LastShares, LastShares, False)
            AddTag(lsb, FixTags.OrderID, OrderID, False)
            AddTag(lsb, FixTags.OrigTime, OrigTime, False)
            AddTag(lsb, FixTags.Side, Side, False)
            AddTag(lsb, FixTags.Symbol, Symbol, False)
            AddTag(lsb, FixTags.Text, Text)
            AddTag(lsb, FixTags.TransactTime, TransactTime, False)
            AddTag(lsb, FixTags.TradeDate, TradeDate, False)
            AddTag(lsb, FixTags.TradeID, TradeID, False)
            ' Tags 9702 and 9021 carry CtiCode and CorrectionNum and are written only in the MIAX
            ' layout.
            AddTag(lsb, "9702", CtiCode, False)
            AddTag(lsb, "9021", CorrectionNum, False)
            AddTag(lsb, "9730", TradeLiquidityIndicator)
            AddTag(lsb, "9687", OrigSession)
            AddTag(lsb, "9688", OrigCompID)
      End Select
      ' ASCII encoding turns any non-ASCII character in a field into '?' in the output bytes.
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   ''' <summary>
   ''' Returns True when either the base class or this class recognises the tag, and False
   ''' otherwise, leaving all fields unchanged.
   ''' </summary>
   Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
      ' The base gets the first chance, so a tag it handles never reaches the fields below.
      If MyBase.ParseTag(piTag, psValue) Then
         Return True
      Else
         ' Every Case stores the raw string with no conversion or checking, and it accepts tags
         ' from both layouts whatever MessageVersion is.
         Select Case piTag
            Case FixTags.Account
               AccountID = psValue
            Case FixTags.ExecTransType
               ExecTransType = psValue
            Case FixTags.ExecID
               ExecID = psValue
            Case FixTags.ExecRefID
               ExecRefID = psValue
            Case FixTags.OrderID
               OrderID = psValue
            Case FixTags.TradeID
               TradeID = psValue
            Case 9702
               CtiCode = psValue
            Case 9021
               CorrectionNum = psValue
            Case FixTags.ClOrdID
               ClOrdID = psValue
            Case FixTags.Symbol
               Symbol = psValue
            Case FixTags.MaturityMonthYear
               MaturityMonthYear = psValue
            Case FixTags.MaturityDay
               MaturityDay = psValue
            Case FixTags.Side
               Side = psValue
            Case 9730
               TradeLiquidityIndicator = psValue
            ' This Case is reached only after MyBase.ParseTag has returned False for the tag.
            Case FixTags.DeliverToCompID
               DeliverToCompID = psValue
            Case FixTags.ClearingAccount
               ClearingAccount = psValue
            Case 9620
               CorrectedPrice = psValue
            Case FixTags.LastShares
               LastShares = psValue
            Case FixTags.LastPx
               LastPx = psValue
            Case FixTags.OrigTime
               OrigTime = psValue
            Case FixTags.TransactTime
               TransactTime = psValue
            ' TradeDate is accepted for any version, though only the MIAX layout writes it.
            Case FixTags.TradeDate
               TradeDate = psValue
            Case 9687
               OrigSession = psValue
            Case 9688
               OrigCompID = psValue
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   ''' <summary>
   ''' Builds a single element named after MessageType, adds the base attributes and then each field
   ''' listed below, and returns only that element's markup.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      XMLUtil.SaveAttribute(lmessagenode, "AccountID", AccountID, False)
      XMLUtil.SaveAttribute(lmessagenode, "ExecTransType", ExecTransType, False)
      XMLUtil.SaveAttribute(lmessagenode, "ExecID", ExecID, False)
      XMLUtil.SaveAttribute(lmessagenode, "ExecRefID", ExecRefID, False)
      XMLUtil.SaveAttribute(lmessagenode, "OrderID", OrderID, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradeID", TradeID, False)
      XMLUtil.SaveAttribute(lmessagenode, "CtiCode", CtiCode, False)
      XMLUtil.SaveAttribute(lmessagenode, "CorrectionNum", CorrectionNum, False)
      XMLUtil.SaveAttribute(lmessagenode, "ClOrdID", ClOrdID, False)
      XMLUtil.SaveAttribute(lmessagenode, "Symbol", Symbol, False)
      XMLUtil.SaveAttribute(lmessagenode, "MaturityMonthYear", MaturityMonthYear, False)
      XMLUtil.SaveAttribute(lmessagenode, "MaturityDay", MaturityDay, False)
      XMLUtil.SaveAttribute(lmessagenode, "Side", Side, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradeLiquidityIndicator", TradeLiquidityIndicator, False)
      XMLUtil.SaveAttribute(lmessagenode, "ClearingAccount", ClearingAccount, False)
      XMLUtil.SaveAttribute(lmessagenode, "CorrectedPrice", CorrectedPrice, False)
      XMLUtil.SaveAttribute(lmessagenode, "LastShares", LastShares, False)
      XMLUtil.SaveAttribute(lmessagenode, "LastPx", LastPx, False)
      XMLUtil.SaveAttribute(lmessagenode, "OrigTime", OrigTime, False)
      XMLUtil.SaveAttribute(lmessagenode, "TransactTime", TransactTime, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradeDate", TradeDate, False)
      XMLUtil.SaveAttribute(lmessagenode, "OrigSession", OrigSession, False)
      XMLUtil.SaveAttribute(lmessagenode, "OrigCompID", OrigCompID, False)
      XMLUtil.SaveAttribute(lmessagenode, "Text", Text, False)

      ' OuterXml of the element alone, so no XML declaration is part of the result.
      Return lmessagenode.OuterXml
   End Function

End Class
