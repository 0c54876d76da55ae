' Carries an account's profit and loss figures for one market and contract as public fields, with
' no change tracking, and converts them to a binary payload and an XML element. BuildMessageBytes
' writes the full version-2 layout, and ParseMessageBytes reads the same fields in the same order,
' taking RPL and RPLUSD only when the payload is newer than version 1. Each nullable decimal is
' written with Write7BitDecimalN and read back with Read7BitDecimalN at the same position.
Imports System.IO
Imports System.Text

Public Class MsgAccountPositionProfit
    Inherits Message

    ''' <summary>
    ''' Any field appended later needs its own MessageVersion guard in ParseMessageBytes, as RPL and
    ''' RPLUSD have.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2
    '! In version 2, add RPL and RPLUSD at the end

    Public AccountID As String
    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    Public Delayed As Boolean
    Public UpdateTime As Date
    Public IsOptions As Boolean
    Public HasData As Boolean
    Public IsImplied As Boolean

    Public Net As Decimal?
    Public UPL As Decimal?
    Public UPLTrade As Decimal?
    Public UPLUSD As Decimal?
    Public UPLTradeUSD As Decimal?

    Public DayNet As Decimal?
    Public DayRPL As Decimal?
    Public DayRPLUSD As Decimal?
    Public DayUPL As Decimal?
    Public DayUPLTrade As Decimal?
    Public DayUPLUSD As Decimal?
    Public DayUPLTradeUSD As Decimal?

    ''' <summary>
    ''' Last in the payload; parsing a version-1 payload leaves these untouched, so on a new
    ''' instance they stay Nothing.
    ''' </summary>
    Public RPL As Decimal?
    Public RPLUSD As Decimal?

    Public Sub New()
        MyBase.New(MessageType.AccountPositionProfit, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Lets a derived message reuse this layout under its own type, category and version in place
    ''' of mciMessageVersion.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Int16)
        MyBase.New(penType, penCategory, piMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountPositionProfit, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Strings start empty because BinaryWriter.Write(String) throws on Nothing and all four go
    ''' through it in BuildMessageBytes.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' default all strings to empty string
        AccountID = ""
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
    End Sub

#Region "ToBinary and ParseMessageData"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBWriter As New BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        ' All four strings use BinaryWriter's length-prefixed format and are read back with
        ' ReadString in the same order.
        oBWriter.Write(AccountID)
        oBWriter.Write(ExchangeID)
        oBWriter.Write(ContractID)
        oBWriter.Write(MarketID)
        oBWriter.Write(Delayed)
        ' UpdateTime uses the 7-bit date helper pair, so it must be read back with
        ' Read7BitDatetime at this same position.
        Write7BitDatetime(oBWriter, UpdateTime)
        oBWriter.Write(IsOptions)
        oBWriter.Write(HasData)
        oBWriter.Write(IsImplied)

        Write7BitDecimalN(oBWriter, Net)
        Write7BitDecimalN(oBWriter, UPL)
        Write7BitDecimalN(oBWriter, UPLTrade)
        Write7BitDecimalN(oBWriter, UPLUSD)
        Write7BitDecimalN(oBWriter, UPLTradeUSD)

        Write7BitDecimalN(oBWriter, DayNet)
        Write7BitDecimalN(oBWriter, DayRPL)
        Write7BitDecimalN(oBWriter, DayRPLUSD)
        Write7BitDecimalN(oBWriter, DayUPL)
        Write7BitDecimalN(oBWriter, DayUPLTrade)
        Write7BitDecimalN(oBWriter, DayUPLUSD)
        Write7BitDecimalN(oBWriter, DayUPLTradeUSD)

        Write7BitDecimalN(oBWriter, RPL)
        Write7BitDecimalN(oBWriter, RPLUSD)

        Dim bData() As Byte = oMemoryStream.ToArray
        Return bData
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBReader As New BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        AccountID = oBReader.ReadString
        ExchangeID = oBReader.ReadString
        ContractID = oBReader.ReadString
        MarketID = oBReader.ReadString
        Delayed = oBReader.ReadBoolean
        UpdateTime = Read7BitDatetime(oBReader)
        IsOptions = oBReader.ReadBoolean
        HasData = oBReader.ReadBoolean
        IsImplied = oBReader.ReadBoolean

        Net = Read7BitDecimalN(oBReader)

        UPL = Read7BitDecimalN(oBReader)
        UPLTrade = Read7BitDecimalN(oBReader)
        UPLUSD = Read7BitDecimalN(oBReader)
        UPLTradeUSD = Read7BitDecimalN(oBReader)

        DayNet = Read7BitDecimalN(oBReader)

        DayRPL = Read7BitDecimalN(oBReader)
        DayRPLUSD = Read7BitDecimalN(oBReader)
        DayUPL = Read7BitDecimalN(oBReader)
        DayUPLTrade = Read7BitDecimalN(oBReader)
        DayUPLUSD = Read7BitDecimalN(oBReader)
        DayUPLTradeUSD = Read7BitDecimalN(oBReader)
        ' Every read above this check runs for all versions; only the two trailing decimals depend
        ' on the payload being version 2 or later.
        If MessageVersion > 1 Then
            RPL = Read7BitDecimalN(oBReader)
            RPLUSD = Read7BitDecimalN(oBReader)
        End If
    End Sub
#End Region

#Region "ToXML and ParseXML"
    ''' <summary>
    ''' The attribute order differs from the binary order, with RPL and RPLUSD placed among the UPL
    ''' fields; it affects only the XML text.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXML As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlNode

        oRoot = oXML.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXML.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oRoot, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRoot, "Delayed", Delayed)
        XMLUtil.SaveAttribute(oRoot, "UpdateTime", UpdateTime)
        XMLUtil.SaveAttribute(oRoot, "IsOptions", IsOptions)
        XMLUtil.SaveAttribute(oRoot, "HasData", HasData)
        XMLUtil.SaveAttribute(oRoot, "IsImplied", IsImplied)

        XMLUtil.SaveAttribute(oRoot, "Net", Net)
        XMLUtil.SaveAttribute(oRoot, "UPL", UPL)
        XMLUtil.SaveAttribute(oRoot, "RPL", RPL)
        XMLUtil.SaveAttribute(oRoot, "UPLTrade", UPLTrade)
        XMLUtil.SaveAttribute(oRoot, "UPLUSD", UPLUSD)
        XMLUtil.SaveAttribute(oRoot, "RPLUSD", RPLUSD)

        XMLUtil.SaveAttribute(oRoot, "UPLTradeUSD", UPLTradeUSD)
        XMLUtil.SaveAttribute(oRoot, "DayNet", DayNet)
        XMLUtil.SaveAttribute(oRoot, "DayRPL", DayRPL)
        XMLUtil.SaveAttribute(oRoot, "DayRPLUSD", DayRPLUSD)
        XMLUtil.SaveAttribute(oRoot, "DayUPL", DayUPL)
        XMLUtil.SaveAttribute(oRoot, "DayUPLTrade", DayUPLTrade)
        XMLUtil.SaveAttribute(oRoot, "DayUPLUSD", DayUPLUSD)
        XMLUtil.SaveAttribute(oRoot, "DayUPLTradeUSD", DayUPLTradeUSD)
        Return oRoot.OuterXml
    End Function
#End Region
End Class
