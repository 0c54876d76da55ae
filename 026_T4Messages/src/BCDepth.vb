Option Strict On
Option Explicit On

#If TARGET_OS <> "linux" Then
imports System.Drawing
#End If
Imports System.Text
Imports System.Runtime.InteropServices

#Region "Driver Messages - DEMO"

''' -----------------------------------------------------------------------------------------------------------------
''' <summary>
''' Message sent to a DUMMY client during login to report the version of the DUMMY driver.
''' </summary>
''' <remarks>This message is also broadcast to all DUMMY clients from the Driver, if those clients are slow and
''' drop out, and then re-connect.</remarks>
''' -----------------------------------------------------------------------------------------------------------------
Public Class MsgDUMMYConnectionData
    Inherits Message
    ''' <summary>
    ''' Version 1 parses with no version checks. A new field must be appended at the end, raise
    ''' this constant and add a MessageVersion check.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    Public DriverMode As DriverMode
    Public SupportedExchanges As String
    Public Time As DateTime

    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable-length message, with variable MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYConnectionData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYConnectionData, MessageCategory.Misc, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ' Time defaults to the moment of construction. Parsing overwrites it with the time the
        ' sender wrote. DriverMode keeps the enum's zero value until set.
        SupportedExchanges = ""
        Time = HighResolutionDateTime.Now
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)

        ' The enum goes out as a fixed four-byte Int32. The numeric values of the DriverMode
        ' members are part of the wire format, so renumbering them changes what the other side
        ' reads.
        oBinWriter.Write(Convert.ToInt32(DriverMode))
        Message.WriteShortString(oBinWriter, SupportedExchanges)
        oBinWriter.Write(Time.Ticks)
        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, Encoding.UTF8)

        ' CType from Int32 does not check the value. An unknown number becomes an undefined
        ' DriverMode rather than raising an error.
        DriverMode = CType(oBinReader.ReadInt32, DriverMode)
        SupportedExchanges = Message.ReadShortString(oBinReader)
        Time = New DateTime(oBinReader.ReadInt64)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        ' ToString gives the member name, or just the number when the value is undefined.
        XMLUtil.SaveAttribute(oXmlNode, "DriverMode", DriverMode.ToString)
        XMLUtil.SaveAttribute(oXmlNode, "SupportedExchanges", SupportedExchanges)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)

        Return oXmlNode.OuterXml
    End Function
End Class

#End Region

#Region "Feed Manager - DEMO"

''' -----------------------------------------------------------------------------------------------------------------
''' <summary>
''' Message sent from a Feed Manager client to the central DUMMY FeedManager to define a contract to be created. The
''' message includes the definition of the contract, and a unique identifier so that the Driver can divide up the
''' contract numbering between multiple instances of the Feed-Manager executable
''' </summary>
''' ------------------------------------------------------------------------------------------------------------------
Public Class MsgDUMMYContractData
    Inherits Message


    ''' <summary>
    ''' Version 2 appended ContractType after DayChangeTimeAlt.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    Public ExchangeID As String     'dev - required
    Public ContractID As String     'dev - required, should be Shortcode?
    Public Description As String    'dev - useful info for terminal
    Public Time As DateTime         'useful 

    Public DayChangeTime As TimeSpan            ' kept as data for the client, used to split trades/orders into different days (for the blotter etc.)
    Public TradingSchedule As String
    Public PriceCode As String                  'dev - part of contract name for safex (eg. FXXQ) - used for T4 internal purposes
    Public DayChangeTimeAlt As TimeSpan         ' Often the same as DayChangeTime but it could be slightly different
    Public ContractType As ContractType
    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable and a fixed length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYContractData, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYContractData, MessageCategory.Depth, piMessageVersion, mciMessageVersion, _
                   pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        Description = ""
        Time = HighResolutionDateTime.Now
        ' These defaults only hold for a message built locally. A parsed message takes both
        ' day change times from the bytes.
        DayChangeTime = TimeSpan.Parse("18:00:00")
        DayChangeTimeAlt = TimeSpan.Parse("19:30:00")
        TradingSchedule = ""
        PriceCode = ""
        ContractType = ContractType.Unknown
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oBinWriter, ExchangeID)
        WriteShortString(oBinWriter, ContractID)
        WriteShortString(oBinWriter, Description)
        oBinWriter.Write(Time.Ticks)
        ' A TimeSpan goes on the wire as Int64 ticks. The default 18:00:00 is 18 x 3600 x
        ' 10,000,000 = 648,000,000,000 ticks.
        oBinWriter.Write(DayChangeTime.Ticks)
        WriteShortString(oBinWriter, TradingSchedule)
        WriteShortString(oBinWriter, PriceCode)
        oBinWriter.Write(DayChangeTimeAlt.Ticks)
        ' ContractType comes last because version 1 data ends at DayChangeTimeAlt.
        ' ParseMessageBytes reads it only when MessageVersion is above 1.
        Write7BitInt(oBinWriter, CType(ContractType, Integer))

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, Encoding.UTF8)

        ExchangeID = ReadShortString(oBinReader)
        ContractID = ReadShortString(oBinReader)
        Description = ReadShortString(oBinReader)
        Time = New DateTime(oBinReader.ReadInt64)
        DayChangeTime = New TimeSpan(oBinReader.ReadInt64)
        TradingSchedule = ReadShortString(oBinReader)
        PriceCode = ReadShortString(oBinReader)
        DayChangeTimeAlt = New TimeSpan(oBinReader.ReadInt64)
        ' Version 1 senders have no ContractType field, so it falls back to Unknown.
        If MessageVersion > 1 Then
            ContractType = CType(Read7BitInt(oBinReader), ContractType)
        Else
            ContractType = ContractType.Unknown
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode
        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractID", ContractID)
        ' ContractType is written as its number, not its name.
        XMLUtil.SaveAttribute(oXmlNode, "ContractType", CType(ContractType, Integer))
        XMLUtil.SaveAttribute(oXmlNode, "Description", Description)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)
        XMLUtil.SaveAttribute(oXmlNode, "DayChangeTime", DayChangeTime)
        XMLUtil.SaveAttribute(oXmlNode, "DayChangeTimeAlt", DayChangeTimeAlt)
        XMLUtil.SaveAttribute(oXmlNode, "TradingSchedule", TradingSchedule)
        XMLUtil.SaveAttribute(oXmlNode, "PriceCode", PriceCode)
        Return oXmlNode.OuterXml
    End Function
End Class

''' <summary>
''' One expiry of a contract, identified by ExchangeID, ContractID and ExpiryDate, with its
''' trading details and ContractType.
''' </summary>
Public Class MsgDUMMYContractMonthData
    Inherits Message

    ''' <summary>
    ''' Version 2 appended ContractType after Time. Version 1 data ends at Time.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    ' Index properties
    Public ExchangeID As String
    Public ContractID As String

    Public ExpiryDate As Integer

    ' contract properties
    Public Description As String        ' eg "December 2008"
    Public LastTradingDate As Date
    Public MinPriceIncrement As Price   '7 bit encoded
    Public Decimals As Integer          'not used for demo

    ' Message cache time-stamp
    Public Time As DateTime
    Public ContractType As ContractType

    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable and a fixed length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYContractMonthData, MessageCategory.Depth, _
                    mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYContractMonthData, MessageCategory.Depth, _
                   piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""

        Description = ""
        ' Time defaults to construction time. Parsing replaces it with the sender's value.
        ' ContractType starts as Unknown so an unset message sends a defined value.
        Time = HighResolutionDateTime.Now
        ContractType = ContractType.Unknown
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oBinWriter, ExchangeID)
        WriteShortString(oBinWriter, ContractID)

        oBinWriter.Write(ExpiryDate)
        WriteShortString(oBinWriter, Description)

        ' LastTradingDate goes out as Int64 ticks and comes back with Unspecified Kind.
        oBinWriter.Write(LastTradingDate.Ticks)
        Write7BitPrice(oBinWriter, MinPriceIncrement)
        ' Decimals is a fixed four-byte Int32, while MinPriceIncrement just before it uses the
        ' seven-bit price encoding. Reading must use the matching call for each.
        oBinWriter.Write(Decimals)

        oBinWriter.Write(Time.Ticks)
        Write7BitInt(oBinWriter, CType(ContractType, Integer))
        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ExchangeID = ReadShortString(oBinReader)
        ContractID = ReadShortString(oBinReader)

        ExpiryDate = oBinReader.ReadInt32

        Description = ReadShortString(oBinReader)

        LastTradingDate = New Date(oBinReader.ReadInt64)
        MinPriceIncrement = Read7BitPrice(oBinReader)
        Decimals = oBinReader.ReadInt32

        Time = New Date(oBinReader.ReadInt64)
        ' Version 1 data ends at Time, so ContractType falls back to Unknown.
        If MessageVersion > 1 Then
            ContractType = CType(Read7BitInt(oBinReader), ContractType)
        Else
            ContractType = ContractType.Unknown
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractType", CType(ContractType, Integer))

        XMLUtil.SaveAttribute(oXmlNode, "ExpiryDate", ExpiryDate)

        XMLUtil.SaveAttribute(oXmlNode, "Description", Description)
        'until this point the message structure is in line with the Shortcode level

        XMLUtil.SaveAttribute(oXmlNode, "LastTradingDate", LastTradingDate)
        XMLUtil.SaveAttribute(oXmlNode, "MinPriceIncrement", MinPriceIncrement)
        XMLUtil.SaveAttribute(oXmlNode, "Decimals", Decimals)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)


        Return oXmlNode.OuterXml
    End Function
End Class

''' <summary>
''' Sets the MarketMode for the market named by MarketID, with a time stamp.
''' </summary>
Public Class MsgDUMMYControlMode
    Inherits Message
    ''' <summary>
    ''' Version 1 layout: MarketID, Mode as Int32, Time as Int64 ticks.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1
    Public MarketID As String
    Public Mode As MarketMode
    Public Time As DateTime
    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable-length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYControlMode, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYControlMode, MessageCategory.Depth, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        MarketID = ""
        Time = HighResolutionDateTime.Now
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oBinWriter, MarketID)
        ' Mode is a fixed four-byte Int32, so the numeric values of MarketMode members are
        ' part of the wire format.
        oBinWriter.Write(CType(Mode, Int32))
        oBinWriter.Write(Time.Ticks)

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        MarketID = ReadShortString(oBinReader)
        ' CType does not validate the number, so an unknown value yields an undefined
        ' MarketMode that ToString prints as a number.
        Mode = CType(oBinReader.ReadInt32, MarketMode)
        Time = New DateTime(oBinReader.ReadInt64)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXmlNode, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)

        Return oXmlNode.OuterXml
    End Function
End Class

''' <summary>
''' Reports whether the market named by MarketID is available, with a time stamp.
''' </summary>
Public Class MsgDUMMYControlStatus
    Inherits Message

    ''' <summary>
    ''' Version 1 layout: MarketID, one Boolean byte, Time as Int64 ticks. A new field must be
    ''' appended with a version check.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    ' Index properties
    Public MarketID As String
    Public Available As Boolean
    ' Message cache time-stamp
    Public Time As DateTime

    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable-length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYControlStatus, MessageCategory.Depth, _
                    mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYControlStatus, MessageCategory.Depth, _
                   piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        MarketID = ""
        Time = HighResolutionDateTime.Now
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        WriteShortString(oBinWriter, MarketID)
        ' BinaryWriter.Write(Boolean) writes one byte, and the parse side matches it with
        ' BinaryReader.ReadBoolean, which returns True for any nonzero byte. The two sides
        ' must stay on the same pair of calls.
        oBinWriter.Write(Available)
        oBinWriter.Write(Time.Ticks)

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        MarketID = ReadShortString(oBinReader)
        Available = oBinReader.ReadBoolean
        Time = New DateTime(oBinReader.ReadInt64)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXmlNode, "Available", Available)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)

        Return oXmlNode.OuterXml
    End Function
End Class

''' <summary>
''' Names an exchange by ExchangeID and Description, with a time stamp.
''' </summary>
Public Class MsgDUMMYExchangeData
    Inherits Message
    ''' <summary>
    ''' Version 1 layout: two short strings then Time as Int64 ticks.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1
    Public ExchangeID As String
    Public Description As String
    Public Time As DateTime
    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable and a fixed length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.DUMMYExchangeData, MessageCategory.Depth, _
                    mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYExchangeData, MessageCategory.Depth, _
                   piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        Description = ""
        Time = HighResolutionDateTime.Now
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oBinWriter, ExchangeID)
        WriteShortString(oBinWriter, Description)
        oBinWriter.Write(Time.Ticks)

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        ExchangeID = ReadShortString(oBinReader)
        Description = ReadShortString(oBinReader)
        Time = New DateTime(oBinReader.ReadInt64)

    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "Description", Description)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)


        Return oXmlNode.OuterXml
    End Function
End Class

#End Region

#Region "T4 Driver MarketData"

Public Class MsgDUMMYMarketData
    Inherits Message
    'is this version call this version number anyway, even more or less half of the fields were sliced off
    'because in history of MARKETDATA there was one version number counter indifferently of ICEOTCEX and DEMO fields
    ' which is out dated as there are duplicate messagetypes unlike any production messages
    Private Const mciMessageVersion As Int16 = 3

    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Integer

    Public MarketID As String
    Public Time As DateTime

    Public ContractType As ContractType
    Public Strike As Price?
    Public Strategy As StrategyType
    ''' <summary>
    ''' This is the same list that Legs returns. Legs being ReadOnly only stops callers from
    ''' replacing the list through the property. Its contents can still change, and moLegs
    ''' itself can be reassigned.
    ''' </summary>
    Public moLegs As List(Of Leg)

    Public ReadOnly Property Legs As List(Of Leg)
        Get
            Return moLegs
        End Get
    End Property

    Public MaintMargin As Double
    Public MaintIntraMargin As Double
    Public MaintVolScan As Double

    ' MarketID = ContractID apart from for contract strategies

    Public Sub New()
        MyBase.New(MessageType.DUMMYMarketData, MessageCategory.Depth, mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.DUMMYMarketData, MessageCategory.Depth, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Initialise the message variables to their unset values
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        Time = HighResolutionDateTime.Now
        ' An empty list, never Nothing, so BuildMessageBytes and BuildMessageXML can take
        ' Legs.Count on a message that has no legs.
        moLegs = New List(Of Leg)
        ContractType = ContractType.Unknown

    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, Encoding.UTF8)
        WriteShortString(oBinWriter, ExchangeID)
        WriteShortString(oBinWriter, ContractID)
        oBinWriter.Write(ExpiryDate)

        WriteShortString(oBinWriter, MarketID)
        oBinWriter.Write(Time.Ticks)

        ' Strategy is a fixed four-byte Int32 ahead of the leg count.
        oBinWriter.Write(CType(Strategy, Int32))

        ' Legs go on the wire as an Int32 count followed by each leg's market ID (short
        ' string) and volume (Int32), in list order. For 2 legs that is: 2, ID1, vol1, ID2,
        ' vol2. ParseMessageBytes reads exactly this sequence.
        oBinWriter.Write(Legs.Count)
        For Each oLeg As Leg In Legs
            WriteShortString(oBinWriter, oLeg.LegMarketID)
            oBinWriter.Write(oLeg.LegVolume)
        Next

        Write7BitInt(oBinWriter, CType(ContractType, Integer))
        ' Strike is a nullable Price and goes through the N variant of the seven-bit price
        ' writer. It is read back with Read7BitPriceN.
        Write7BitPriceN(oBinWriter, Strike)

        ' The three margins are eight-byte doubles and must stay last, since only version 3
        ' data contains them.
        oBinWriter.Write(MaintMargin)
        oBinWriter.Write(MaintIntraMargin)
        oBinWriter.Write(MaintVolScan)

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, Encoding.UTF8)

        ' Parsing always starts a new list. Any reference to the old list, taken before
        ' parsing through Legs or moLegs, will not see the parsed legs.
        moLegs = New List(Of Leg)

        ExchangeID = ReadShortString(oBinReader)
        ContractID = ReadShortString(oBinReader)
        ExpiryDate = oBinReader.ReadInt32

        MarketID = ReadShortString(oBinReader)
        Time = New DateTime(oBinReader.ReadInt64)

        Strategy = CType(oBinReader.ReadInt32, StrategyType)
        ' For is inclusive, so the count is reduced by one to get the last index. With 3 legs
        ' liLegCount is 2 and the loop runs for 0, 1 and 2. With zero legs, or any negative
        ' count, liLegCount is below 0 and no leg is read.
        Dim liLegCount = oBinReader.ReadInt32 - 1

        For liCount = 0 To liLegCount
            Dim lsLegMarketID As String = ReadShortString(oBinReader)
            Dim liLegVolume As Integer = oBinReader.ReadInt32

            Legs.Add(New Leg(lsLegMarketID, liLegVolume))
        Next
        ' Version 1 data ends after the legs. ContractType falls back to Unknown, and Strike
        ' is not assigned here.
        If MessageVersion > 1 Then
            ContractType = CType(Read7BitInt(oBinReader), ContractType)
            Strike = Read7BitPriceN(oBinReader)
        Else
            ContractType = ContractType.Unknown
        End If
        ' Versions 1 and 2 carry no margins. For them, MaintMargin, MaintIntraMargin and
        ' MaintVolScan are not assigned by this method.
        If MessageVersion > 2 Then
            MaintMargin = oBinReader.ReadDouble
            MaintIntraMargin = oBinReader.ReadDouble
            MaintVolScan = oBinReader.ReadDouble
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oXmlNode, "ExpiryDate", ExpiryDate)
        XMLUtil.SaveAttribute(oXmlNode, "ContractType", CType(ContractType, Integer))
        ' Strike may be Nothing when no strike was set or received.
        XMLUtil.SaveAttribute(oXmlNode, "Strike", Strike)

        XMLUtil.SaveAttribute(oXmlNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXmlNode, "Time", Time)

        XMLUtil.SaveAttribute(oXmlNode, "Strategy", Strategy.ToString())
        ' LegCount is written as an attribute, and each leg also becomes its own Leg child
        ' element.
        XMLUtil.SaveAttribute(oXmlNode, "LegCount", Legs.Count)
        For Each oLeg As Leg In Legs
            Dim oLegNode As Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            oXmlNode.AppendChild(oLegNode)
            XMLUtil.SaveAttribute(oLegNode, "LegMarketID", oLeg.LegMarketID, False)
            XMLUtil.SaveAttribute(oLegNode, "LegVolume", oLeg.LegVolume.ToString(), False)
        Next

        XMLUtil.SaveAttribute(oXmlNode, "MaintMargin", MaintMargin)
        XMLUtil.SaveAttribute(oXmlNode, "MaintIntraMargin", MaintIntraMargin)
        XMLUtil.SaveAttribute(oXmlNode, "MaintVolScan", MaintVolScan)
        Return oXmlNode.OuterXml
    End Function

    ''' <summary>
    ''' A leg cannot change once made, because both fields are ReadOnly and set only in the
    ''' constructor.
    ''' </summary>
    Public Class Leg
        Public ReadOnly LegMarketID As String
        Public ReadOnly LegVolume As Integer

        ''' <summary>
        ''' The first argument is stored as LegMarketID.
        ''' </summary>
        Public Sub New(psLegUniqueID As String, piLegVolume As Integer)
            LegMarketID = psLegUniqueID
            LegVolume = piLegVolume
        End Sub
    End Class
End Class

#End Region
