' Holds one real-time index market data message as plain strings and converts it between three
' forms. ParseTag fills the fields from incoming tag name and value pairs. InitMessageData resets
' every field before that parsing. BuildMessageBytes writes the fields back out as ASCII tag data
' after the base class data. BuildMessageXML writes them as attributes of a single XML element.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.Text
Imports System.Xml

''' <summary>
''' Every field is kept as a string with no numeric conversion, so values pass unchanged from
''' parsing to the byte and XML outputs.
''' </summary>
Public Class MsgOptiqMDGRealTimeIndex
    Inherits MsgOptiqMDGApplicationBase
    ' Messages class member variables
    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String
    Public SymbolIndex As String
    Public IndexLevel As String
    Public PercentageOfCapitalization As String
    Public PercentageVarFromPrevClose As String
    Public NumberOfTradedInstrumentsInIndex As String
    Public IndexLevelType As String
    Public IndexPriceCode As String

    Public Sub New()
        ' Both constructors give the same message type and the Depth category. The second also
        ' passes a message version and raw byte data to the base constructor.
        MyBase.New(MessageType.OptiqMDGRealTimeIndex, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGRealTimeIndex, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        ' Used to init the messages member data
        ' child classes must call this function when message is translated.
        MyBase.InitMessageData()

        ' Init all member data
        ' numeric data is alreday inited with base call
        ' Init all non numeric data with basic constructor
        MarketDataSequenceNumber = Me.sEmptyField
        ' Each field that ParseTag can set is reset here, including MarketDataSequenceNumber from
        ' the base class. A tag missing from the incoming data therefore reads as sEmptyField
        ' instead of keeping an earlier value.
        RebroadcastIndicator = Me.sEmptyField
        EMM = Me.sEmptyField
        EventTime = Me.sEmptyField
        SymbolIndex = Me.sEmptyField
        IndexLevel = Me.sEmptyField
        PercentageOfCapitalization = Me.sEmptyField
        PercentageVarFromPrevClose = Me.sEmptyField
        NumberOfTradedInstrumentsInIndex = Me.sEmptyField
        IndexLevelType = Me.sEmptyField
        IndexPriceCode = Me.sEmptyField

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Used to build a byte array message
        Dim oSB As StringBuilder

        ' Handle string or non string data types
        oSB = New StringBuilder

        ' Append base class data
        oSB.Append(BaseBuildMessage)

        ' These tag names must match the ParseTag cases exactly, including spellings such as
        ' "prctVarfromPrevClose". Otherwise a field is lost when the bytes are parsed again. This
        ' call order sets the order of tags after the base data.
        AddTag(oSB, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(oSB, "rebroadcastIndicator", RebroadcastIndicator, False)
        AddTag(oSB, "eMM", EMM, False)
        AddTag(oSB, "eventTime", EventTime, False)
        AddTag(oSB, "symbolIndex", SymbolIndex, False)
        AddTag(oSB, "indexLevel", IndexLevel, False)
        AddTag(oSB, "pctgOfCapitalization", PercentageOfCapitalization, False)
        AddTag(oSB, "prctVarfromPrevClose", PercentageVarFromPrevClose, False)
        AddTag(oSB, "numTradedInstruments", NumberOfTradedInstrumentsInIndex, False)
        AddTag(oSB, "indexLevelType", IndexLevelType, False)
        AddTag(oSB, "indexPriceCode", IndexPriceCode, False)

        ' ASCII encoding turns any non-ASCII character in a field into a question mark.
        Return System.Text.ASCIIEncoding.ASCII.GetBytes(oSB.ToString)

    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

        ' The correct Select..Case statement is automatically generated
        Select Case psTagName
            Case "mDSeqNum" : MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
            Case "eMM" : EMM = psValue
            Case "eventTime" : EventTime = psValue
            Case "symbolIndex" : SymbolIndex = psValue
            Case "indexLevel" : IndexLevel = psValue
            Case "pctgOfCapitalization" : PercentageOfCapitalization = psValue
            Case "prctVarfromPrevClose" : PercentageVarFromPrevClose = psValue
            Case "numTradedInstruments" : NumberOfTradedInstrumentsInIndex = psValue
            Case "indexLevelType" : IndexLevelType = psValue
            Case "indexPriceCode" : IndexPriceCode = psValue
            ' An unknown tag with an empty value is ignored without a trace. For a non-empty
            ' value, the first formatted string carries only the tag number and name, while the
            ' trace text also carries the value.
            Case Else : If Not String.IsNullOrEmpty(psValue) Then Tracing.EmailTraceOnce(Per.Day, String.Format("MsgOptiqMDGRealTimeIndex.ParseTag(), Tag={0}, TagName={1}", piTag, psTagName), "MsgOptiqMDGRealTimeIndex.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End Select

        ' Returns True for every tag, unknown ones included, so this method never reports a parse
        ' failure to its caller.
        Return True

    End Function

    Protected Overrides Function BuildMessageXML() As String

        ' Used to build a XML message
        Dim oDoc As XmlDocument
        Dim oNode As XmlNode

        oDoc = New XmlDocument
        ' The root element is named after the MessageType value. The attributes below use property
        ' names rather than the wire tag names, so the XML and byte forms label the same field
        ' differently.
        oNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        ' Append base class data
        SaveBaseAttributes(oNode)

        ' Append class specific data
        XMLUtil.SaveAttribute(oNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(oNode, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(oNode, "EMM", EMM)
        XMLUtil.SaveAttribute(oNode, "EventTime", EventTime)
        XMLUtil.SaveAttribute(oNode, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(oNode, "IndexLevel", IndexLevel)
        XMLUtil.SaveAttribute(oNode, "PercentageOfCapitalization", PercentageOfCapitalization)
        XMLUtil.SaveAttribute(oNode, "PercentageVarFromPrevClose", PercentageVarFromPrevClose)
        XMLUtil.SaveAttribute(oNode, "NumberOfTradedInstrumentsInIndex", NumberOfTradedInstrumentsInIndex)
        XMLUtil.SaveAttribute(oNode, "IndexLevelType", IndexLevelType)
        XMLUtil.SaveAttribute(oNode, "IndexPriceCode", IndexPriceCode)
        Return oNode.OuterXml()

    End Function

End Class
