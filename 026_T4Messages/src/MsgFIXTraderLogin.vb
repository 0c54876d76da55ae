' Represents a FIX trader login and converts it between tag=value bytes, per-tag parsing and an
' XML element. BuildMessageBytes picks the ICE or T4 body layout from MessageVersion. ParseTag
' fills fields from any tag it knows, and BuildMessageXML writes all twelve fields.
' GetScrubbedBytes reparses supplied bytes into a separate instance, replaces a non-blank Password
' and RawData with asterisks, and returns that instance's bytes.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTraderLogin
   Inherits MsgFIXBase

   Public ClientId As String
   Public Username As String
   Public Password As String
   Public RawData As String
   Public DirectElectronicAccess As String
   Public TradingCapacity As String
   Public LiquidityProvision As String
   Public CommodityDerivIndicator As String
   Public InvestmentDecision As String
   Public ExecutionDecision As String
   Public ClientIDCode As String
   Public MiFIDID As String

   Public Sub New()
      ' Login messages use the Misc category, unlike the Order category of the trade cancel.
      MyBase.New(MessageType.FIXTraderLogin, MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTraderLogin, MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      ClientId = ""
      Username = ""
      Password = ""
      RawData = ""
      DirectElectronicAccess = ""
      TradingCapacity = ""
      LiquidityProvision = ""
      CommodityDerivIndicator = ""
      InvestmentDecision = ""
      ExecutionDecision = ""
      ClientIDCode = ""
      MiFIDID = ""
   End Sub

   ''' <summary>
   ''' ICE sends RawData but not Password and adds tags 9700 to 9707. T4 sends Password and RawData
   ''' and none of the 97xx tags. Any other version gets only the base header.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      Select Case MessageVersion
         Case FixMessageVersion.ICE
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
            AddTag(lsb, FixTags.RawData, RawData, False)

            ' The eight custom tags pass True explicitly, where the Username and RawData calls
            ' above pass False.
            AddTag(lsb, "9700", DirectElectronicAccess, True)
            AddTag(lsb, "9701", TradingCapacity, True)
            AddTag(lsb, "9702", LiquidityProvision, True)
            AddTag(lsb, "9703", CommodityDerivIndicator, True)
            AddTag(lsb, "9704", InvestmentDecision, True)
            AddTag(lsb, "9705", ExecutionDecision, True)
            AddTag(lsb, "9706", ClientIDCode, True)
            AddTag(lsb, "9707", MiFIDID, True)

         Case FixMessageVersion.T4
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
            AddTag(lsb, FixTags.Password, Password, False)
            ' Unlike the ICE branch, RawData here uses the three-argument form with no flag.
            AddTag(lsb, FixTags.RawData, RawData)
      End Select
      ' Non-ASCII characters in any field become '?' in the returned bytes.
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   ''' <summary>
   ''' All listed tags are accepted whatever MessageVersion is, so a T4 message carrying tag 9700
   ''' still fills DirectElectronicAccess.
   ''' </summary>
   Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
      If MyBase.ParseTag(piTag, psValue) Then
         Return True
      Else
         Select Case piTag
            Case FixTags.ClientId
               ClientId = psValue
            Case FixTags.Username
               Username = psValue
            Case FixTags.Password
               Password = psValue
            Case FixTags.RawData
               RawData = psValue
            Case 9700
               DirectElectronicAccess = psValue
            Case 9701
               TradingCapacity = psValue
            ' Here 9702 maps to LiquidityProvision, while the trade cancel maps the same number to
            ' CtiCode; each class reads its own tags.
            Case 9702
               LiquidityProvision = psValue
            Case 9703
               CommodityDerivIndicator = psValue
            Case 9704
               InvestmentDecision = psValue
            Case 9705
               ExecutionDecision = psValue
            Case 9706
               ClientIDCode = psValue
            Case 9707
               MiFIDID = psValue
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   ''' <summary>
   ''' Writes all twelve fields whatever the version, including fields the chosen layout never
   ''' sends.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      XMLUtil.SaveAttribute(lmessagenode, "ClientId", ClientId, False)
      XMLUtil.SaveAttribute(lmessagenode, "Username", Username, False)
      XMLUtil.SaveAttribute(lmessagenode, "Password", Password, False)
      XMLUtil.SaveAttribute(lmessagenode, "RawData", RawData, False)
      XMLUtil.SaveAttribute(lmessagenode, "DirectElectronicAccess", DirectElectronicAccess, False)
      XMLUtil.SaveAttribute(lmessagenode, "TradingCapacity", TradingCapacity, False)
      XMLUtil.SaveAttribute(lmessagenode, "LiquidityProvision", LiquidityProvision, False)
      XMLUtil.SaveAttribute(lmessagenode, "CommodityDerivIndicator", CommodityDerivIndicator, False)
      XMLUtil.SaveAttribute(lmessagenode, "InvestmentDecision", InvestmentDecision, False)
      XMLUtil.SaveAttribute(lmessagenode, "ExecutionDecision", ExecutionDecision, False)
      XMLUtil.SaveAttribute(lmessagenode, "ClientIDCode", ClientIDCode, False)
      XMLUtil.SaveAttribute(lmessagenode, "MiFIDID", MiFIDID, False)

      Return lmessagenode.OuterXml
   End Function

   ''' <summary>
   ''' Rebuilds a separate message of the same type and version from pbData. It
   ''' masks the copy and returns the copy's bytes, so this instance keeps its real Password and
   ''' RawData.
   ''' </summary>
   Public Overrides Function GetScrubbedBytes(ByVal pbData As Byte()) As Byte()
      ' DirectCast throws InvalidCastException if the factory returns another class for this
      ' MessageType and MessageVersion.
      Dim lmessage As MsgFIXTraderLogin = DirectCast(Message.GetMessageFromMessageType(MessageType, MessageVersion, pbData), MsgFIXTraderLogin)

      ' Null, empty or whitespace-only values are left as they are, so a blank Password stays
      ' distinct from a masked one.
      If Not String.IsNullOrWhiteSpace(lmessage.Password) Then
         lmessage.Password = "***"
      End If
      If Not String.IsNullOrWhiteSpace(lmessage.RawData) Then
         lmessage.RawData = "***"
      End If
      ' This call comes after both fields are masked and before Bytes is read from the copy.
      lmessage.Unprepared()
      Return lmessage.Bytes
   End Function

End Class
