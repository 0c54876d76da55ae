' Holds one order inside an order submission message and serializes it in pieces that the parent
' message interleaves with its own fields. BuildMessageBytes writes the base piece, and
' BuildMessageBytes4, 6 and 8 write later extensions. Each Parse method reads exactly the bytes
' its Build counterpart writes, in the same order, so the two must be changed together.
' BuildMessageXML appends an Order element with the same data plus Send.
Imports System.IO
Imports System.Xml

Partial Public Class MsgOrderSubmission2

    Public Class Order

        Public UniqueID As String = ""
        Public ExchangeOrderID As String = ""
        Public BuySell As BuySell
        Public PriceType As PriceType
        Public TimeType As TimeType
        Public Volume As Integer
        ''' <summary>
        ''' The tick fields marked obsolete are still written and read in the base binary layout, so
        ''' removing them would shift every field after them. The nullable Price fields travel only
        ''' in the version 6 extension.
        ''' </summary>
        <Obsolete("Use Price Instead", False)>
        Public LimitTicks As Integer
        Public LimitPrice As Price?
        <Obsolete("Use Price Instead", False)>
        Public StopTicks As Integer
        Public StopPrice As Price?
        Public MaxShow As Integer
        Public OpenClose As OpenClose
        Public Tag As String = ""
        <Obsolete("Use Price Instead", False)>
        Public TrailTicks As Integer = 0
        Public TrailPrice As Price?
        Public TrailRevisionInterval As Integer
        Public TrailRevisionChange As Integer
        Public ActivationType As ActivationType
        <Obsolete("Use ActivationDetails Instead", False)>
        Public ActivationValue As String = ""
        Public TagClOrdId As String = ""
        Public TagRelationID As String = ""
        Public MaxVolume As Integer = 0
        Public ActivationDetails As String = ""
        ''' <summary>
        ''' Send is never written to the binary form. It only decides whether the parent writes this
        ''' order at all, and it appears in XML. Orders created while parsing keep the default True.
        ''' </summary>
        Public Send As Boolean = True

        ''' <summary>
        ''' The constructor is Friend, so code outside the assembly gets orders only through the
        ''' parent's Add, which also puts them in the parent's list.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' There are no field tags or lengths to resync on, so every field here must be read back
        ''' in this exact order by ParseMessageBytes. The Integer fields go through BinaryWriter as
        ''' 4 little-endian bytes each, matching ReadInt32 on the other side.
        ''' </summary>
        Friend Sub BuildMessageBytes(poWriter As BinaryWriter)
            WriteShortString(poWriter, UniqueID)
            WriteShortString(poWriter, ExchangeOrderID)
            WriteInt(poWriter, BuySell, IntSize.Byte)
            WriteInt(poWriter, PriceType, IntSize.Byte)
            WriteInt(poWriter, TimeType, IntSize.Byte)
            poWriter.Write(Volume)
            poWriter.Write(LimitTicks)
            poWriter.Write(StopTicks)
            WriteInt(poWriter, OpenClose, IntSize.Byte)
            WriteShortString(poWriter, Tag)
            poWriter.Write(TrailTicks)
            poWriter.Write(TrailRevisionInterval)
            poWriter.Write(TrailRevisionChange)
            WriteInt(poWriter, ActivationType, IntSize.Byte)
            WriteShortString(poWriter, ActivationValue)
            poWriter.Write(MaxShow)
            WriteShortString(poWriter, TagClOrdId)
            WriteShortString(poWriter, TagRelationID)
        End Sub

        Friend Sub ParseMessageBytes(poReader As BinaryReader)
            ' UniqueID is upper-cased on read but not on write, so an ID sent as "ab12" comes back
            ' as "AB12".
            UniqueID = UCase(ReadShortString(poReader))
            ExchangeOrderID = ReadShortString(poReader)
            BuySell = ReadInt(poReader, IntSize.Byte)
            PriceType = ReadInt(poReader, IntSize.Byte)
            TimeType = ReadInt(poReader, IntSize.Byte)
            Volume = poReader.ReadInt32
            LimitTicks = poReader.ReadInt32
            StopTicks = poReader.ReadInt32
            OpenClose = ReadInt(poReader, IntSize.Byte)
            Tag = ReadShortString(poReader)
            TrailTicks = poReader.ReadInt32
            TrailRevisionInterval = poReader.ReadInt32
            TrailRevisionChange = poReader.ReadInt32
            ActivationType = ReadInt(poReader, IntSize.Byte)
            ActivationValue = ReadShortString(poReader)
            MaxShow = poReader.ReadInt32
            TagClOrdId = ReadShortString(poReader)
            TagRelationID = ReadShortString(poReader)

        End Sub
        ''' <summary>
        ''' The parent reads this extension only when the message version is above 3, after SMPID
        ''' and ATSRegulatoryID.
        ''' </summary>
        Friend Sub BuildMessageBytes4(poWriter As BinaryWriter)
            poWriter.Write(MaxVolume)
        End Sub

        Friend Sub ParseMessageBytes4(poReader As BinaryReader)
            MaxVolume = poReader.ReadInt32

        End Sub

        ''' <summary>
        ''' The parent reads this extension only for versions above 5. The three prices must stay in
        ''' the order Limit, Stop, Trail to match ParseMessageBytes6.
        ''' </summary>
        Friend Sub BuildMessageBytes6(poWriter As BinaryWriter)
            WritePrice(poWriter, LimitPrice)
            WritePrice(poWriter, StopPrice)
            WritePrice(poWriter, TrailPrice)

        End Sub

        Friend Sub ParseMessageBytes6(poReader As BinaryReader)
            LimitPrice = ReadPrice(poReader)
            StopPrice = ReadPrice(poReader)
            TrailPrice = ReadPrice(poReader)
        End Sub

        Friend Sub BuildMessageBytes8(poWriter As BinaryWriter)
            ' This uses BinaryWriter's own length-prefixed string, not WriteShortString, so
            ' ParseMessageBytes8 must read it with ReadString.
            poWriter.Write(ActivationDetails)
        End Sub

        Friend Sub ParseMessageBytes8(poReader As BinaryReader)
            ActivationDetails = poReader.ReadString
        End Sub

        ''' <summary>
        ''' The given node must belong to a document, because OwnerDocument creates the new Order
        ''' element. Enum fields are stored by name through ToString, while the nullable prices and
        ''' MaxVolume are passed to SaveAttribute as they are.
        ''' </summary>
        Public Sub BuildMessageXML(poNode As XmlNode)
            Dim oOrders As XmlNode

            oOrders = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Order", "")
            poNode.AppendChild(oOrders)

            XMLUtil.SaveAttribute(oOrders, "UniqueID", UniqueID)
            XMLUtil.SaveAttribute(oOrders, "ExchangeOrderID", ExchangeOrderID)
            XMLUtil.SaveAttribute(oOrders, "BuySell", BuySell.ToString)
            XMLUtil.SaveAttribute(oOrders, "PriceType", PriceType.ToString)
            XMLUtil.SaveAttribute(oOrders, "TimeType", TimeType.ToString)
            XMLUtil.SaveAttribute(oOrders, "Volume", Volume.ToString)
            XMLUtil.SaveAttribute(oOrders, "LimitTicks", LimitTicks.ToString)
            XMLUtil.SaveAttribute(oOrders, "LimitPrice", LimitPrice)
            XMLUtil.SaveAttribute(oOrders, "StopTicks", StopTicks.ToString)
            XMLUtil.SaveAttribute(oOrders, "StopPrice", StopPrice)
            XMLUtil.SaveAttribute(oOrders, "OpenClose", OpenClose.ToString)
            XMLUtil.SaveAttribute(oOrders, "Tag", Tag)
            XMLUtil.SaveAttribute(oOrders, "TrailTicks", TrailTicks.ToString)
            XMLUtil.SaveAttribute(oOrders, "TrailPrice", TrailPrice)
            XMLUtil.SaveAttribute(oOrders, "TrailRevisionInterval", TrailRevisionInterval.ToString)
            XMLUtil.SaveAttribute(oOrders, "TrailRevisionChange", TrailRevisionChange.ToString)
            XMLUtil.SaveAttribute(oOrders, "Send", Send.ToString)
            XMLUtil.SaveAttribute(oOrders, "ActivationType", ActivationType.ToString)
            XMLUtil.SaveAttribute(oOrders, "ActivationValue", ActivationValue)
            XMLUtil.SaveAttribute(oOrders, "ActivationDetails", ActivationDetails)
            XMLUtil.SaveAttribute(oOrders, "MaxShow", MaxShow.ToString)
            XMLUtil.SaveAttribute(oOrders, "TagClOrdId", TagClOrdId)
            XMLUtil.SaveAttribute(oOrders, "TagRelationID", TagRelationID)
            XMLUtil.SaveAttribute(oOrders, "MaxVolume", MaxVolume)
        End Sub
    End Class

End Class
