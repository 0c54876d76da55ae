' Builds and reads the login request in one of two byte layouts, chosen by MessageVersion: TCP or
' MULTICAST. The TCP layout carries the request sequence number, a 30-byte user name and a 30-byte
' password, a 12-byte feed version and eight one-byte feature flags, for 84 bytes. The multicast
' layout keeps the sequence number and credentials, then adds the strip-info flag, a two-byte zero
' filler and one-byte strategy and multicast codes, for 69 bytes. Encoding and parsing switch on
' the same version, so bytes must be parsed under the version that built them. BuildMessageXML
' ignores the version and emits every field.
Imports System.IO

''' <summary>
''' RequestSeqID comes from MsgICEImpactRequestMessageBase; this class adds the login fields.
''' </summary>
Public Class MsgICEImpactLogin
    Inherits MsgICEImpactRequestMessageBase


    Public UserName As String
    Public Password As String
    Public GetMarketStatsUpdate As Boolean
    Public MktDataBuffering As Boolean
    Public FeedVersion As String
    Public GetMessageBundleMarker As Boolean
    Public GetImpliedOrders As Boolean
    Public GetUnofficialSettlementPrices As Boolean
    Public GetQvMessages As Boolean
    Public GetMarketEventMessages As Boolean
    Public GetStripInfoMessages As Boolean
    ''' <summary>
    ''' StrategyPreference and MulticastInfo are used only by the multicast layout, one byte each.
    ''' </summary>
    Public StrategyPreference As String
    Public MulticastInfo As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactLogin, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactLogin, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Runs the request base initializer rather than BaseInitMessageData, then sets the
        ' defaults: six flags on, GetMarketEventMessages and GetStripInfoMessages off, and every
        ' string empty.
        MyBase.InitMessageData()
        UserName = String.Empty
        Password = String.Empty
        GetMarketStatsUpdate = True
        MktDataBuffering = True
        FeedVersion = String.Empty
        GetMessageBundleMarker = True
        GetImpliedOrders = True
        GetUnofficialSettlementPrices = True
        GetQvMessages = True
        GetMarketEventMessages = False
        GetStripInfoMessages = False
        StrategyPreference = ""
        MulticastInfo = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        ' The short MessageVersion is cast to ICEImpact.MessageVersion. A value that matches
        ' neither case writes nothing, and an empty array is returned.
        Select Case CType(MessageVersion, ICEImpact.MessageVersion)
            Case ICEImpact.MessageVersion.TCP
                MsgICEImpactMessageBase.EncodeIntegerValue(Me.RequestSeqID, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.UserName, 30, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.Password, 30, w)
                ' Each flag goes through EncodeBooleanValue and takes one byte, as the parse
                ' offsets 64 and 65 show.
                Me.EncodeBooleanValue(Me.GetMarketStatsUpdate, w)
                Me.EncodeBooleanValue(Me.MktDataBuffering, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.FeedVersion, 12, w)
                Me.EncodeBooleanValue(Me.GetMessageBundleMarker, w)
                Me.EncodeBooleanValue(Me.GetImpliedOrders, w)
                Me.EncodeBooleanValue(Me.GetUnofficialSettlementPrices, w)
                Me.EncodeBooleanValue(Me.GetQvMessages, w)
                Me.EncodeBooleanValue(Me.GetMarketEventMessages, w)
                Me.EncodeBooleanValue(Me.GetStripInfoMessages, w)
            ' GetStripInfoMessages is the only flag sent in this layout; the other flags stay on
            ' the object but do not reach the wire.
            Case ICEImpact.MessageVersion.MULTICAST
                MsgICEImpactMessageBase.EncodeIntegerValue(Me.RequestSeqID, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.UserName, 30, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.Password, 30, w)
                Me.EncodeBooleanValue(Me.GetStripInfoMessages, w)
                ' Two zero bytes fill offsets 65 to 66; the parser reads them and discards them.
                MsgICEImpactMessageBase.EncodeShortValue(0, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.StrategyPreference, 1, w)
                MsgICEImpactMessageBase.EncodeStringValue(Me.MulticastInfo, 1, w)
        End Select

        Return memStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Uses the same switch as the encoder: TCP decodes at absolute offsets, while multicast
        ' reads sequentially. A version that matches neither case leaves every field untouched.
        Select Case CType(MessageVersion, ICEImpact.MessageVersion)
            Case ICEImpact.MessageVersion.TCP
                'RequestSeqID 0:3
                Me.RequestSeqID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)

                'UserName 4:33
                Me.UserName = MsgICEImpactMessageBase.DecodeStringValue(pbData, 4, 30)

                'Password 34:63
                Me.Password = MsgICEImpactMessageBase.DecodeStringValue(pbData, 34, 30)

                'GetMarketStatsUpdate 64:64
                Me.GetMarketStatsUpdate = Me.DecodeBooleanValue(pbData, 64)

                'MktDataBuffering 65:65
                Me.MktDataBuffering = Me.DecodeBooleanValue(pbData, 65)

                'FeedVersion 66:77
                Me.FeedVersion = MsgICEImpactMessageBase.DecodeStringValue(pbData, 66, 12)

                'GetMessageBundleMarker 78:78
                Me.GetMessageBundleMarker = Me.DecodeBooleanValue(pbData, 78)

                'GetImpliedOrders 79:79
                Me.GetImpliedOrders = Me.DecodeBooleanValue(pbData, 79)

                'GetUnofficialSettlementPrices 80:80
                Me.GetUnofficialSettlementPrices = Me.DecodeBooleanValue(pbData, 80)

                'GetQvMessages 81:81
                Me.GetQvMessages = Me.DecodeBooleanValue(pbData, 81)

                'GetMarketEventMessages 82:82
                Me.GetMarketEventMessages = Me.DecodeBooleanValue(pbData, 82)

                'GetStripInfoMessages 83:83
                Me.GetStripInfoMessages = Me.DecodeBooleanValue(pbData, 83)
            ' Sequential reads, so this order must match the multicast branch of
            ' BuildMessageBytes.
            Case ICEImpact.MessageVersion.MULTICAST
                Using reader As New BinaryReader(New MemoryStream(pbData))
                    Me.RequestSeqID = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)
                    Me.UserName = MsgICEImpactMessageBase.ReadICEStringValue(reader, 30)
                    Me.Password = MsgICEImpactMessageBase.ReadICEStringValue(reader, 30)
                    Me.GetStripInfoMessages = Me.ReadICEBooleanValue(reader)
                    ' The result is discarded; the call consumes the two filler bytes so that
                    ' StrategyPreference is read from offset 67.
                    MsgICEImpactMessageBase.ReadICEShortValue(reader)
                    Me.StrategyPreference = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)
                    Me.MulticastInfo = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)
                End Using
        End Select


    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        ' Fields from both layouts are written, so for either version some attributes show
        ' defaults or earlier values rather than anything that was on the wire.
        XMLUtil.SaveAttribute(bodyNode, "RequestSeqID", Me.RequestSeqID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "UserName", Me.UserName)
        XMLUtil.SaveAttribute(bodyNode, "Password", Me.Password)
        XMLUtil.SaveAttribute(bodyNode, "GetMarketStatsUpdate", Me.GetMarketStatsUpdate.ToString)
        XMLUtil.SaveAttribute(bodyNode, "MktDataBuffering", Me.MktDataBuffering.ToString)
        XMLUtil.SaveAttribute(bodyNode, "FeedVersion", Me.FeedVersion)
        XMLUtil.SaveAttribute(bodyNode, "GetMessageBundleMarker", Me.GetMessageBundleMarker.ToString)
        XMLUtil.SaveAttribute(bodyNode, "GetImpliedOrders", Me.GetImpliedOrders.ToString)
        XMLUtil.SaveAttribute(bodyNode, "GetUnofficialSettlementPrices", Me.GetUnofficialSettlementPrices.ToString)
        XMLUtil.SaveAttribute(bodyNode, "GetQvMessages", Me.GetQvMessages.ToString)
        XMLUtil.SaveAttribute(bodyNode, "GetMarketEventMessages", Me.GetMarketEventMessages.ToString)
        XMLUtil.SaveAttribute(bodyNode, "GetStripInfoMessages", Me.GetStripInfoMessages.ToString)
        XMLUtil.SaveAttribute(bodyNode, "StrategyPreference", Me.StrategyPreference)
        XMLUtil.SaveAttribute(bodyNode, "MulticastInfo", Me.MulticastInfo)

        Return bodyNode.OuterXml
    End Function

End Class
