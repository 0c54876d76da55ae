' Represents a FIX trading session status and converts it between tag=value bytes and XML.
' BuildMessageBytes writes one of four body layouts chosen by MessageVersion, so the same field
' can go out under different tag numbers. ParseTag accepts tags from every layout into one set of
' fields. For example, tag 28828 from an EurexEMDI25 message lands in FastMarketIndicator, and a
' rebuild as EurexEMDI40 writes it as 2447. BuildMessageXML writes all twelve fields as
' attributes.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTradingSessionStatus
   Inherits MsgFIXBase

   Public TradSesReqID As String
   Public TradingSessionID As String
   Public TradSessStatus As String
   Public MarketCondition As String
   Public MarketSegmentID As String
   Public TradingSessionSubID As String
   Public FastMarketIndicator As String
   Public TransactTime As String
   Public TradeDate As String
   Public TradSesEvent As String
   Public RefApplLastMsgID As String
   Public TESTradSesStatus As String

   Public Sub New()
      ' Session status uses the Depth category, as the request does.
      MyBase.New(MessageType.FIXTradingSessionStatus, MessageCategory.Depth)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTradingSessionStatus, MessageCategory.Depth, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      TradSesReqID = ""
      TradingSessionID = ""
      TradSessStatus = ""
      MarketCondition = ""
      MarketSegmentID = ""
      TradingSessionSubID = ""
      FastMarketIndicator = ""
      TransactTime = ""
      TradeDate = ""
      TradSesEvent = ""
      RefApplLastMsgID = ""
      TESTradSesStatus = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      ' Versions outside the four groups below get only the base header.
      Select Case MessageVersion
         ' NADEX sends only the request ID, session ID and status; it is the only layout that
         ' writes TradSesReqID.
         Case FixMessageVersion.NADEX
            AddTag(lsb, "335", TradSesReqID, False)
            AddTag(lsb, "336", TradingSessionID, False)
            AddTag(lsb, "340", TradSessStatus, False)
         ' The earliest Eurex layout writes the fast-market flag under tag 28828 and has no
         ' TESTradSesStatus.
         Case FixMessageVersion.EurexEMDI, FixMessageVersion.EurexEMDI25
            AddTag(lsb, "1300", MarketSegmentID, False)
            AddTag(lsb, "336", TradingSessionID, False)
            AddTag(lsb, "625", TradingSessionSubID, False)
            AddTag(lsb, "340", TradSessStatus, False)
            AddTag(lsb, "28828", FastMarketIndicator, False)
            AddTag(lsb, "60", TransactTime, False)
         ' From these versions on, the fast-market flag uses tag 2447 and TESTradSesStatus (25044)
         ' is added.
         Case FixMessageVersion.EurexEMDI40, FixMessageVersion.EurexEMDI50
            AddTag(lsb, "1300", MarketSegmentID, False)
            AddTag(lsb, "336", TradingSessionID, False)
            AddTag(lsb, "625", TradingSessionSubID, False)
            AddTag(lsb, "340", TradSessStatus, False)
            AddTag(lsb, "2447", FastMarketIndicator, False)
            AddTag(lsb, "60", TransactTime, False)
            AddTag(lsb, "25044", TESTradSesStatus, False)
         ' Versions EurexEMDI60 through EurexEMDI140 share one layout, which adds MarketCondition
         ' (2705) to the previous one.
         Case FixMessageVersion.EurexEMDI60, FixMessageVersion.EurexEMDI61,
              FixMessageVersion.EurexEMDI70, FixMessageVersion.EurexEMDI71,
              FixMessageVersion.EurexEMDI80, FixMessageVersion.EurexEMDI81,
              FixMessageVersion.EurexEMDI90, FixMessageVersion.EurexEMDI91,
              FixMessageVersion.EurexEMDI100, FixMessageVersion.EurexEMDI101,
              FixMessageVersion.EurexEMDI110, FixMessageVersion.EurexEMDI111,
              FixMessageVersion.EurexEMDI120, FixMessageVersion.EurexEMDI121,
              FixMessageVersion.EurexEMDI130, FixMessageVersion.EurexEMDI131,
              FixMessageVersion.EurexEMDI140
            AddTag(lsb, "1300", MarketSegmentID, False)
            AddTag(lsb, "336", TradingSessionID, False)
            AddTag(lsb, "625", TradingSessionSubID, False)
            AddTag(lsb, "340", TradSessStatus, False)
            AddTag(lsb, "2705", MarketCondition, False)
            AddTag(lsb, "2447", FastMarketIndicator, False)
            AddTag(lsb, "60", TransactTime, False)
            AddTag(lsb, "25044", TESTradSesStatus, False)
      End Select
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   ''' <summary>
   ''' Every tag from all layouts is accepted whatever MessageVersion is; an unknown tag returns
   ''' False and leaves fields unchanged.
   ''' </summary>
   Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
      If MyBase.ParseTag(piTag, psValue) Then
         Return True
      Else
         Select Case piTag
            Case 335
               TradSesReqID = psValue
            Case FixTags.TradingSessionID
               TradingSessionID = psValue
            Case FixTags.TradSesStatus
               TradSessStatus = psValue
            Case FixTags.MarketCondition
               MarketCondition = psValue
            Case FixTags.MarketSegmentID
               MarketSegmentID = psValue
            Case FixTags.TradingSessionSubID
               TradingSessionSubID = psValue
            ' 28828 is listed with the named constant, so the old and new fast-market tags both
            ' fill the same field.
            Case FixTags.FastMarketIndicator, 28828
               FastMarketIndicator = psValue
            Case FixTags.TransactTime
               TransactTime = psValue
            ' TradeDate, TradSesEvent and RefApplLastMsgID are read here and saved in XML, but
            ' none of the byte layouts writes them.
            Case FixTags.TradeDate
               TradeDate = psValue
            Case FixTags.TradSesEvent
               TradSesEvent = psValue
            Case 28722
               RefApplLastMsgID = psValue
            Case 25044
               TESTradSesStatus = psValue
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   ''' <summary>
   ''' Builds an element named after MessageType and writes all twelve fields, including ones the
   ''' current layout never sends.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      XMLUtil.SaveAttribute(lmessagenode, "TradSesReqID", TradSesReqID, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradingSessionID", TradingSessionID, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradSessStatus", TradSessStatus, False)
      XMLUtil.SaveAttribute(lmessagenode, "MarketCondition", MarketCondition, False)
      XMLUtil.SaveAttribute(lmessagenode, "MarketSegmentID", MarketSegmentID, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradingSessionSubID", TradingSessionSubID, False)
      XMLUtil.SaveAttribute(lmessagenode, "FastMarketIndicator", FastMarketIndicator, False)
      XMLUtil.SaveAttribute(lmessagenode, "TransactTime", TransactTime, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradeDate", TradeDate, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradSesEvent", TradSesEvent, False)
      XMLUtil.SaveAttribute(lmessagenode, "RefApplLastMsgID", RefApplLastMsgID, False)
      XMLUtil.SaveAttribute(lmessagenode, "TESTradSesStatus", TESTradSesStatus, False)

      Return lmessagenode.OuterXml
   End Function

End Class
