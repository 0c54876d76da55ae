' Holds one account's position figures for one market in a message that can be built from values,
' turned into bytes, rebuilt from bytes and shown as XML. Values come in through the long
' constructor or ParseMessageBytes. They are kept in private fields and go out through read-only
' properties, BuildMessageBytes or BuildMessageXML. The byte layout is positional, with no tags,
' so BuildMessageBytes and ParseMessageBytes must list the same fields in the same order, with
' matching write and read helpers. The Price? and Decimal? fields can be empty, while the counts,
' plain decimals and trade date always hold a value.
Imports System.IO
Imports T4
Imports System.Text
Imports System.Xml

''' <summary>
''' Account ID and number come from MsgRTDAccountBase, and this class sets them only through
''' SetIDandNumber; it adds the market ID and the position figures.
''' </summary>
Public Class MsgRTDPositionUpdate
    Inherits MsgRTDAccountBase

    ''' <summary>
    ''' Current layout version. The parameterless and value constructors stamp it, and it is handed
    ''' over beside the sender's version when bytes are received.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Public field, so callers can change it after construction; it is written as the third short
    ''' string, right after the account number.
    ''' </summary>
    Public MarketID As String

    ''' <summary>
    ''' Counts are Integer and go on the wire as 4-byte Int32 values, so each count takes a fixed
    ''' four bytes whatever its size.
    ''' </summary>
    Private miBuys As Integer
    Private miSells As Integer
    Private miWorkingBuys As Integer
    Private miWorkingSells As Integer
    ''' <summary>
    ''' Plain Decimal values start at zero rather than empty and use the non-nullable
    ''' Write7BitDecimal and Read7BitDecimal pair.
    ''' </summary>
    Private mdecOvernightUPL As Decimal
    Private mdecMargin As Decimal
    Private mdecMP As Decimal
    Private miOvernightPosition As Integer
    Private miDayBuys As Integer
    Private miDaySells As Integer
    ''' <summary>
    ''' Only Ticks are serialised, so DateTimeKind is not carried and a parsed value always has Kind
    ''' Unspecified.
    ''' </summary>
    Private mdTradeDate As Date
    ''' <summary>
    ''' Public, unlike its neighbours, so code outside the class can change what Premium returns and
    ''' what BuildMessageBytes writes.
    ''' </summary>
    Public mdecPremium As Decimal
    Private miTotalOpenVolume As Integer
    Private mdecFeesAndCommissions As Decimal
    Private miPrevPosition As Integer
    Private mdecPrevMargin As Decimal

    ''' <summary>
    ''' Nullable prices, written with WritePrice and read with ReadPrice in their declaration order.
    ''' </summary>
    Private moAverageOpenPrice As Price?
    Private moTotalOpenPrice As Price?
    Private moTotalBuyFillPrice As Price?
    Private moTotalSellFillPrice As Price?
    Private moDayTotalBuyFillPrice As Price?
    Private moDayTotalSellFillPrice As Price?
    Private moTotalOvernightPrice As Price?

    ''' <summary>
    ''' Nullable decimals. All seventeen, RPL included, use the N variants of the 7-bit decimal
    ''' helpers, and a reader must use that same variant at the same position.
    ''' </summary>
    Private mdecUPLPrevDayTheo As Decimal?
    Private mdecUPLCurDayTheo As Decimal?
    Private mdecUPL As Decimal?
    Private mdecRPL As Decimal?
    Private mdecUPLT As Decimal?
    Private mdecUPLUSD As Decimal?
    Private mdecUPLTUSD As Decimal?
    Private mdecDayRPL As Decimal?
    Private mdecDayRPLUSD As Decimal?
    Private mdecDayUPL As Decimal?
    Private mdecDayUPLUSD As Decimal?
    Private mdecDayUPLT As Decimal?
    Private mdecDayUPLTUSD As Decimal?

    ''' <summary>
    ''' These four are the last values in both the byte layout and the XML layout.
    ''' </summary>
    Private mdecUPLPrevDayHeldSettleSettle As Decimal?
    Private mdecUPLCurDayHeldSettle As Decimal?
    Private mdecUPLPrevDayMidPrice As Decimal?
    Private mdecUPLCurDayMidPrice As Decimal?

    ''' <summary>
    ''' Read-only views; the private fields behind them change only in the value constructor and in
    ''' ParseMessageBytes.
    ''' </summary>
    Public ReadOnly Property Buys As Integer
        Get
            Return miBuys
        End Get
    End Property

    Public ReadOnly Property Sells As Integer
        Get
            Return miSells
        End Get
    End Property

    Public ReadOnly Property DayBuys As Integer
        Get
            Return miDayBuys
        End Get
    End Property

    Public ReadOnly Property DaySells As Integer
        Get
            Return miDaySells
        End Get
    End Property

    Public ReadOnly Property WorkingBuys As Integer
        Get
            Return miWorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells As Integer
        Get
            Return miWorkingSells
        End Get
    End Property

    Public ReadOnly Property OvernightUPL As Decimal
        Get
            Return mdecOvernightUPL
        End Get
    End Property

    Public ReadOnly Property Margin As Decimal
        Get
            Return mdecMargin
        End Get
    End Property

    Public ReadOnly Property MP As Decimal
        Get
            Return mdecMP
        End Get
    End Property

    Public ReadOnly Property OvernightPosition As Integer
        Get
            Return miOvernightPosition
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return mdTradeDate
        End Get
    End Property

    Public ReadOnly Property Premium As Decimal
        Get
            Return mdecPremium
        End Get
    End Property

    Public ReadOnly Property TotalOpenVolume As Integer
        Get
            Return miTotalOpenVolume
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions As Decimal
        Get
            Return mdecFeesAndCommissions
        End Get
    End Property

    Public ReadOnly Property PrevPosition As Integer
        Get
            Return miPrevPosition
        End Get
    End Property

    Public ReadOnly Property PrevMargin As Decimal
        Get
            Return mdecPrevMargin
        End Get
    End Property


    ''' <summary>
    ''' None of these parameterized getters reads poMarket; each returns the same field as its
    ''' parameterless counterpart further down.
    ''' </summary>
    <Obsolete("Market Parameter Not Required")>
    Public ReadOnly Property AverageOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moAverageOpenPrice
        End Get
    End Property

    Public ReadOnly Property TotalOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moTotalOpenPrice
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moTotalBuyFillPrice
        End Get
    End Property

    Public ReadOnly Property TotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moTotalSellFillPrice
        End Get
    End Property

    Public ReadOnly Property DayTotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moDayTotalBuyFillPrice
        End Get
    End Property

    Public ReadOnly Property DayTotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price
        Get
            Return moDayTotalSellFillPrice
        End Get
    End Property

    ''' <summary>
    ''' Returning the Price? field as a Price unwraps it, which throws InvalidOperationException
    ''' when no price is set; the same holds for the parameterized getters above.
    ''' </summary>
    Public ReadOnly Property AverageOpenPrice As Price
        Get
            Return moAverageOpenPrice
        End Get
    End Property

    Public ReadOnly Property TotalOpenPrice As Price
        Get
            Return moTotalOpenPrice
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillPrice As Price
        Get
            Return moTotalBuyFillPrice
        End Get
    End Property

    Public ReadOnly Property TotalSellFillPrice As Price
        Get
            Return moTotalSellFillPrice
        End Get
    End Property

    Public ReadOnly Property DayTotalBuyFillPrice As Price
        Get
            Return moDayTotalBuyFillPrice
        End Get
    End Property

    Public ReadOnly Property DayTotalSellFillPrice As Price
        Get
            Return moDayTotalSellFillPrice
        End Get
    End Property

    ''' <summary>
    ''' Unlike the six Price getters, this passes the nullable through, so an unset price reaches
    ''' the caller as Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property TotalOvernightPrice As Price?
        Get
            Return moTotalOvernightPrice
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayTheo As Decimal?
        Get
            Return mdecUPLPrevDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLCurDayTheo As Decimal?
        Get
            Return mdecUPLCurDayTheo
        End Get
    End Property

    Public ReadOnly Property UPL As Decimal?
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property RPL As Decimal?
        Get
            Return mdecRPL
        End Get
    End Property

    Public ReadOnly Property UPLT As Decimal?
        Get
            Return mdecUPLT
        End Get
    End Property

    Public ReadOnly Property UPLUSD As Decimal?
        Get
            Return mdecUPLUSD
        End Get
    End Property

    Public ReadOnly Property UPLTUSD As Decimal?
        Get
            Return mdecUPLTUSD
        End Get
    End Property

    Public ReadOnly Property DayRPL As Decimal?
        Get
            Return mdecDayRPL
        End Get
    End Property

    Public ReadOnly Property DayRPLUSD As Decimal?
        Get
            Return mdecDayRPLUSD
        End Get
    End Property

    Public ReadOnly Property DayUPL As Decimal?
        Get
            Return mdecDayUPL
        End Get
    End Property

    Public ReadOnly Property DayUPLUSD As Decimal?
        Get
            Return mdecDayUPLUSD
        End Get
    End Property

    Public ReadOnly Property DayUPLT As Decimal?
        Get
            Return mdecDayUPLT
        End Get
    End Property

    Public ReadOnly Property DayUPLTUSD As Decimal?
        Get
            Return mdecDayUPLTUSD
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayHeldSettleSettle As Decimal?
        Get
            Return mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property

    Public ReadOnly Property UPLCurDayHeldSettle As Decimal?
        Get
            Return mdecUPLCurDayHeldSettle
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayMidPrice As Decimal?
        Get
            Return mdecUPLPrevDayMidPrice
        End Get
    End Property

    ''' <summary>
    ''' Reads the same field as UPLCurDayMidPrice, which the attribute names as its replacement.
    ''' </summary>
    <Obsolete("Replace with UPLCurDayMidPrice")>
    Public ReadOnly Property mUPLCurDayMidPrice As Decimal?
        Get
            Return mdecUPLCurDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLCurDayMidPrice As Decimal?
        Get
            Return mdecUPLCurDayMidPrice
        End Get
    End Property

    ''' <summary>
    ''' Message at the current version. No field is set here, so counts and plain decimals start at
    ''' zero, and prices and nullable decimals start at Nothing.
    ''' </summary>
    Public Sub New()

        MyBase.New(MessageType.RTDPositionUpdate, MessageCategory.RTD, mciMessageVersion)

    End Sub

    ''' <summary>
    ''' For received data: the sender's version and pbData go to the base constructor together with
    ''' mciMessageVersion. This class makes no version check of its own, and ParseMessageBytes reads
    ''' every field whatever the version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.New(MessageType.RTDPositionUpdate, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Fills every field in one call. Arguments follow the field declaration order, not the byte
    ''' layout, so RPL is the 30th argument but the eighth value written, straight after
    ''' WorkingSells.
    ''' </summary>
    Public Sub New(ByVal accountid As String,
                           ByVal accountnumber As String,
                           ByVal marketid As String,
                           ByVal buys As Integer,
                           ByVal sells As Integer,
                           ByVal workingbuys As Integer,
                           ByVal workingsells As Integer,
                           ByVal overnightupl As Decimal,
                           ByVal margin As Decimal,
                           ByVal mp As Decimal,
                           ByVal overnightposition As Integer,
                           ByVal daybuys As Integer,
                           ByVal daysells As Integer,
                           ByVal tradedate As Date,
                           ByVal premium As Decimal,
                           ByVal totalopenvolume As Integer,
                           ByVal feesandcommissions As Decimal,
                           ByVal prevposition As Integer,
                           ByVal prevmargin As Decimal,
                           ByVal averageopenprice As Price?,
                           ByVal totalopenprice As Price?,
                           ByVal totalbuyfillprice As Price?,
                           ByVal totalsellfillprice As Price?,
                           ByVal daytotalbuyfillprice As Price?,
                           ByVal daytotalsellfillprice As Price?,
                           ByVal totalovernightprice As Price?,
                           ByVal uplprevdaytheo As Decimal?,
                           ByVal uplcurdaytheo As Decimal?,
                           ByVal upl As Decimal?,
                           ByVal rpl As Decimal?,
                           ByVal uplt As Decimal?,
                           ByVal uplusd As Decimal?,
                           ByVal upltusd As Decimal?,
                           ByVal dayrpl As Decimal?,
                           ByVal dayrplusd As Decimal?,
                           ByVal dayupl As Decimal?,
                           ByVal dayuplusd As Decimal?,
                           ByVal dayuplt As Decimal?,
                           ByVal dayupltusd As Decimal?,
                           ByVal uplprevdayheldsettlesettle As Decimal?,
                           ByVal uplcurdayheldsettle As Decimal?,
                           ByVal uplprevdaymidprice As Decimal?,
                           ByVal uplcurdaymidprice As Decimal?)

        MyBase.New(MessageType.RTDPositionUpdate, MessageCategory.RTD, mciMessageVersion)

        ' Unlike ParseMessageBytes, no upper-casing is done here, so a lower-case ID is kept and
        ' written as given.
        SetIDandNumber(accountid, accountnumber)
        Me.MarketID = marketid

        miBuys = buys
        miSells = sells
        miWorkingBuys = workingbuys
        miWorkingSells = workingsells
        mdecOvernightUPL = overnightupl
        mdecMargin = margin
        mdecMP = mp
        miOvernightPosition = overnightposition
        miDayBuys = daybuys
        miDaySells = daysells
        mdTradeDate = tradedate
        mdecPremium = premium
        miTotalOpenVolume = totalopenvolume
        mdecFeesAndCommissions = feesandcommissions
        miPrevPosition = prevposition
        mdecPrevMargin = prevmargin

        moAverageOpenPrice = averageopenprice
        moTotalOpenPrice = totalopenprice
        moTotalBuyFillPrice = totalbuyfillprice
        moTotalSellFillPrice = totalsellfillprice
        moDayTotalBuyFillPrice = daytotalbuyfillprice
        moDayTotalSellFillPrice = daytotalsellfillprice

        moTotalOvernightPrice = totalovernightprice
        mdecUPLPrevDayTheo = uplprevdaytheo
        mdecUPLCurDayTheo = uplcurdaytheo
        mdecUPL = upl
        mdecRPL = rpl
        mdecUPLT = uplt
        mdecUPLUSD = uplusd
        mdecUPLTUSD = upltusd
        mdecDayRPL = dayrpl
        mdecDayRPLUSD = dayrplusd
        mdecDayUPL = dayupl
        mdecDayUPLUSD = dayuplusd
        mdecDayUPLT = dayuplt
        mdecDayUPLTUSD = dayupltusd

        mdecUPLPrevDayHeldSettleSettle = uplprevdayheldsettlesettle
        mdecUPLCurDayHeldSettle = uplcurdayheldsettle
        mdecUPLPrevDayMidPrice = uplprevdaymidprice
        mdecUPLCurDayMidPrice = uplcurdaymidprice

    End Sub

    ''' <summary>
    ''' Resets only the account identifiers and MarketID to empty strings; counts, prices and
    ''' decimals are left as they are.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        SetIDandNumber("", "")
        MarketID = ""

    End Sub

    ''' <summary>
    ''' The writes below are the wire contract that ParseMessageBytes reads back one for one, with
    ''' no tags or lengths between values. Any insertion, removal or reorder must be made in both
    ''' methods together. For example, the four counts after MarketID take 16 bytes and TradeDate
    ''' takes 8.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New MemoryStream
        Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)

        ' Each identifier goes through WriteShortString and must be read back with
        ' ReadShortString, not BinaryReader.ReadString.
        WriteShortString(loWriter, AccountID)
        WriteShortString(loWriter, AccountNumber)
        WriteShortString(loWriter, MarketID)
        loWriter.Write(miBuys)
        loWriter.Write(miSells)
        loWriter.Write(miWorkingBuys)
        loWriter.Write(miWorkingSells)
        ' RPL sits here, ahead of the plain decimals, rather than with the other nullable figures;
        ' ParseMessageBytes reads it at the same spot.
        Write7BitDecimalN(loWriter, mdecRPL)
        Write7BitDecimal(loWriter, mdecOvernightUPL)
        Write7BitDecimal(loWriter, mdecMargin)
        loWriter.Write(miOvernightPosition)
        ' DateTime.Ticks as an Int64; the reader rebuilds the Date from the same eight bytes.
        loWriter.Write(mdTradeDate.Ticks)
        Write7BitDecimal(loWriter, mdecMP)
        Write7BitDecimal(loWriter, mdecPremium)
        loWriter.Write(miTotalOpenVolume)
        Write7BitDecimal(loWriter, mdecFeesAndCommissions)
        loWriter.Write(miPrevPosition)
        Write7BitDecimal(loWriter, mdecPrevMargin)
        ' DayBuys and DaySells follow PrevMargin on the wire, even though they are declared and
        ' passed earlier.
        loWriter.Write(miDayBuys)
        loWriter.Write(miDaySells)

        ' Seven prices. TotalOvernightPrice is last here, but in the XML it comes straight after
        ' OvernightPosition.
        WritePrice(loWriter, moAverageOpenPrice)
        WritePrice(loWriter, moTotalOpenPrice)
        WritePrice(loWriter, moTotalBuyFillPrice)
        WritePrice(loWriter, moTotalSellFillPrice)
        WritePrice(loWriter, moDayTotalBuyFillPrice)
        WritePrice(loWriter, moDayTotalSellFillPrice)
        WritePrice(loWriter, moTotalOvernightPrice)

        ' UPLT comes before the USD figures here, which is not declaration order; the read
        ' sequence follows this order exactly.
        Write7BitDecimalN(loWriter, mdecUPLPrevDayTheo)
        Write7BitDecimalN(loWriter, mdecUPLCurDayTheo)
        Write7BitDecimalN(loWriter, mdecUPL)
        Write7BitDecimalN(loWriter, mdecUPLT)
        Write7BitDecimalN(loWriter, mdecUPLUSD)
        Write7BitDecimalN(loWriter, mdecUPLTUSD)
        Write7BitDecimalN(loWriter, mdecDayRPL)
        Write7BitDecimalN(loWriter, mdecDayRPLUSD)
        Write7BitDecimalN(loWriter, mdecDayUPL)
        Write7BitDecimalN(loWriter, mdecDayUPLUSD)
        Write7BitDecimalN(loWriter, mdecDayUPLT)
        Write7BitDecimalN(loWriter, mdecDayUPLTUSD)

        Write7BitDecimalN(loWriter, mdecUPLPrevDayHeldSettleSettle)
        Write7BitDecimalN(loWriter, mdecUPLCurDayHeldSettle)
        Write7BitDecimalN(loWriter, mdecUPLPrevDayMidPrice)
        Write7BitDecimalN(loWriter, mdecUPLCurDayMidPrice)

        ' ToArray returns everything written, whatever the stream position.
        Return loMem.ToArray()

    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes field for field. Nothing checks length or version, so a shorter
    ''' buffer ends in EndOfStreamException from the reader, and one value at the wrong position
    ''' shifts every value after it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMem, System.Text.Encoding.UTF8)

        ' VB evaluates arguments left to right, so the ID is read before the number, matching the
        ' write order. Only the ID is upper-cased, so an ID written as "abc" comes back as "ABC".
        SetIDandNumber(UCase(ReadShortString(loReader)), ReadShortString(loReader))
        MarketID = ReadShortString(loReader)
        miBuys = loReader.ReadInt32
        miSells = loReader.ReadInt32
        miWorkingBuys = loReader.ReadInt32
        miWorkingSells = loReader.ReadInt32
        mdecRPL = Read7BitDecimalN(loReader)
        mdecOvernightUPL = Read7BitDecimal(loReader)
        mdecMargin = Read7BitDecimal(loReader)
        miOvernightPosition = loReader.ReadInt32
        ' New Date(Long) throws ArgumentOutOfRangeException for ticks outside DateTime's range,
        ' and the result has Kind Unspecified.
        mdTradeDate = New Date(loReader.ReadInt64)
        mdecMP = Read7BitDecimal(loReader)
        mdecPremium = Read7BitDecimal(loReader)
        miTotalOpenVolume = loReader.ReadInt32
        mdecFeesAndCommissions = Read7BitDecimal(loReader)

        miPrevPosition = loReader.ReadInt32()
        mdecPrevMargin = Read7BitDecimal(loReader)

        miDayBuys = loReader.ReadInt32()
        miDaySells = loReader.ReadInt32()

        moAverageOpenPrice = ReadPrice(loReader)
        moTotalOpenPrice = ReadPrice(loReader)
        moTotalBuyFillPrice = ReadPrice(loReader)
        moTotalSellFillPrice = ReadPrice(loReader)
        moDayTotalBuyFillPrice = ReadPrice(loReader)
        moDayTotalSellFillPrice = ReadPrice(loReader)
        moTotalOvernightPrice = ReadPrice(loReader)

        ' The sixteen remaining nullable figures, in the same order as the writes after the
        ' prices.
        mdecUPLPrevDayTheo = Read7BitDecimalN(loReader)
        mdecUPLCurDayTheo = Read7BitDecimalN(loReader)
        mdecUPL = Read7BitDecimalN(loReader)
        mdecUPLT = Read7BitDecimalN(loReader)
        mdecUPLUSD = Read7BitDecimalN(loReader)
        mdecUPLTUSD = Read7BitDecimalN(loReader)
        mdecDayRPL = Read7BitDecimalN(loReader)
        mdecDayRPLUSD = Read7BitDecimalN(loReader)
        mdecDayUPL = Read7BitDecimalN(loReader)
        mdecDayUPLUSD = Read7BitDecimalN(loReader)
        mdecDayUPLT = Read7BitDecimalN(loReader)
        mdecDayUPLTUSD = Read7BitDecimalN(loReader)
        mdecUPLPrevDayHeldSettleSettle = Read7BitDecimalN(loReader)
        mdecUPLCurDayHeldSettle = Read7BitDecimalN(loReader)
        mdecUPLPrevDayMidPrice = Read7BitDecimalN(loReader)
        mdecUPLCurDayMidPrice = Read7BitDecimalN(loReader)
    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, with every value as an attribute. Attribute
    ''' order does not depend on the byte layout and can be changed alone. AccountNumber goes into
    ''' the bytes but not into this XML.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument
        Dim loXMLParentNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, [MessageType].ToString(), "")

        loXMLDoc.AppendChild(loXMLParentNode)

        XMLUtil.SaveAttribute(loXMLParentNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loXMLParentNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loXMLParentNode, "Buys", miBuys)
        XMLUtil.SaveAttribute(loXMLParentNode, "Sells", miSells)
        XMLUtil.SaveAttribute(loXMLParentNode, "WorkingBuys", miWorkingBuys)
        XMLUtil.SaveAttribute(loXMLParentNode, "WorkingSells", miWorkingSells)
        XMLUtil.SaveAttribute(loXMLParentNode, "RPL", mdecRPL)
        XMLUtil.SaveAttribute(loXMLParentNode, "OvernightUPL", mdecOvernightUPL)
        XMLUtil.SaveAttribute(loXMLParentNode, "Margin", mdecMargin)
        XMLUtil.SaveAttribute(loXMLParentNode, "MP", mdecMP)
        XMLUtil.SaveAttribute(loXMLParentNode, "OvernightPosition", miOvernightPosition)
        XMLUtil.SaveAttribute(loXMLParentNode, "TotalOvernightPrice", moTotalOvernightPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "TradeDate", mdTradeDate)
        XMLUtil.SaveAttribute(loXMLParentNode, "Premium", mdecPremium)
        XMLUtil.SaveAttribute(loXMLParentNode, "TotalOpenVolume", miTotalOpenVolume)
        XMLUtil.SaveAttribute(loXMLParentNode, "FeesAndCommissions", mdecFeesAndCommissions)
        XMLUtil.SaveAttribute(loXMLParentNode, "PrevPosition", miPrevPosition)
        XMLUtil.SaveAttribute(loXMLParentNode, "PrevMargin", mdecPrevMargin)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayBuys", miDayBuys)
        XMLUtil.SaveAttribute(loXMLParentNode, "DaySells", miDaySells)
        XMLUtil.SaveAttribute(loXMLParentNode, "AverageOpenPrice", moAverageOpenPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "TotalOpenPrice", moTotalOpenPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "TotalBuyFillPrice", moTotalBuyFillPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "TotalSellFillPrice", moTotalSellFillPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayTotalBuyFillPrice", moDayTotalBuyFillPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayTotalSellFillPrice", moDayTotalSellFillPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLPrevDayTheo", mdecUPLPrevDayTheo)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLCurDayTheo", mdecUPLCurDayTheo)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPL", mdecUPL)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLT", mdecUPLT)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLUSD", mdecUPLUSD)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLTUSD", mdecUPLTUSD)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayRPL", mdecDayRPL)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayRPLUSD", mdecDayRPLUSD)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayUPL", mdecDayUPL)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayUPLUSD", mdecDayUPLUSD)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayUPLT", mdecDayUPLT)
        XMLUtil.SaveAttribute(loXMLParentNode, "DayUPLTUSD", mdecDayUPLTUSD)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLPrevDayHeldSettleSettle", mdecUPLPrevDayHeldSettleSettle)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLCurDayHeldSettle", mdecUPLCurDayHeldSettle)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLPrevDayMidPrice", mdecUPLPrevDayMidPrice)
        XMLUtil.SaveAttribute(loXMLParentNode, "UPLCurDayMidPrice", mdecUPLCurDayMidPrice)

        ' Returns only the root element's markup, with no XML declaration.
        Return loXMLParentNode.OuterXml

    End Function

End Class
