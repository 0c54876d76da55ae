Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Same as MsgExOrderUpdatePull but with dictionary tokens.
''' </summary>
Public Class MsgExOrderUpdatePullD
	Inherits MsgExOrderUpdateBaseD


#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' Allows order to be pulled after some time has elapsed.
	''' </summary>
	Public Duration As Integer
#End Region


	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		' Outgoing messages built this way always carry mciMessageVersion, so they are written
		' in the newest layout.
		MyBase.New(MessageType.ExOrderUpdatePullD, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		' The sender's version and this class's current version both go to the base.
		' ParseMessageBytes branches on MessageVersion, so fields added later must only be
		' read behind such a check.
		MyBase.New(MessageType.ExOrderUpdatePullD, piMessageVersion, mciMessageVersion, pbData)
	End Sub


	''' <summary>
	''' IsError is False, so code that calls this constructor still compiles, with a warning.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15", False)>
	Public Sub New(poMessage As MsgExOrderUpdatePull)
		MyBase.New(MessageType.ExOrderUpdatePullD, mciMessageVersion)
		' CopyFrom carries the base fields. Only the fields this class declares are copied
		' below.
		CopyFrom(poMessage)
		Me.Success = poMessage.Success
		Me.Reason = poMessage.Reason
		Me.Duration = poMessage.Duration
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()

		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		' The base fields come first, and BaseParseMessageBytes reads them from the same
		' reader, so the derived fields start where the base left off. Both build and parse
		' must call the base before touching their own fields.
		BaseBuildMessageBytes(roWriter)

		' Each write here has a matching read at the same position in ParseMessageBytes. New
		' fields belong at the end, with mciMessageVersion raised and the read behind a
		' MessageVersion check, as the revision and sent messages do.
		Message.WriteBoolean(roWriter, Success)
		Message.WriteShortString(roWriter, Reason)
		Message.Write7BitInt(roWriter, Duration)

		' ToArray returns every written byte whatever the stream position is. The base bytes
		' come first, then the derived fields.
		Return roMemoryStream.ToArray

	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roMemoryStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roMemoryStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Me.Success = Message.ReadBoolean(roReader)
		Me.Reason = Message.ReadShortString(roReader)
		Me.Duration = Message.Read7BitInt(roReader)

	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String

		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		' BaseToXML writes the base attributes before the derived ones. The result is only the
		' message element's OuterXml, with no XML declaration.
		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Duration), Duration)

		Return roXMLMessageNode.OuterXml

	End Function
#End Region

End Class


''' <summary>
''' Used by the Exchange module to report a revision to an order.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public Class MsgExOrderUpdateRevision
	Inherits MsgExOrderUpdateBase

#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 2


	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The Working Volume of The Update Revision
	''' </summary>
	Public Volume As Integer

	''' <summary>
	''' The number of ticks the order is placed from the last trade
	''' this value is not used by the OMS.
	''' </summary>
	<Obsolete("Use Price Instead", False)>
	Public LimitTicks As Integer

	''' <summary>
	''' The limit price.
	''' </summary>
	Public LimitPrice As Price?

	''' <summary>
	''' The number of ticks the stop is placed from the last trade
	''' this value is not used by the OMS.
	''' </summary>
	<Obsolete("Use Price Instead", False)>
	Public StopTicks As Integer

	''' <summary>
	''' The stop price.
	''' </summary>
	Public StopPrice As Price?

	''' <summary>
	''' The initial time-in-force of the order.
	''' </summary>
	Public TimeType As TimeType

	''' <summary>
	'''  The initial order type of the order.
	''' </summary>
	Public PriceType As PriceType

	''' <summary>
	''' The exchange order ID.
	''' </summary>
	Public ExchangeOrderID As String

	''' <summary>
	''' The open quantity.
	''' </summary>
	Public WorkingVolume As Integer

	''' <summary>
	''' The total volume of fills on this order
	''' </summary>
	Public TotalFillVolume As Integer

	''' <summary>
	''' The number of shares we want show in the market amongst ice bergs
	''' </summary>
	Public MaxShow As Integer

	''' <summary>
	''' Allows order to be pulled after some time has elapsed.
	''' </summary>
	Public Duration As Integer
#End Region

	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		' A message built here is written as version 2 and always includes both prices.
		MyBase.New(MessageType.ExOrderUpdateRevision, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		' Parsing relies on MessageVersion. A version-1 revision payload has no price fields.
		MyBase.New(MessageType.ExOrderUpdateRevision, piMessageVersion, mciMessageVersion, pbData)
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
		Volume = -1
		ExchangeOrderID = ""
		WorkingVolume = -1
		TotalFillVolume = -1
		MaxShow = -1
		' These -1 defaults round-trip unchanged in this class because TimeType and PriceType
		' travel as full Int32 values.
		PriceType = CType(-1, PriceType)
		TimeType = CType(-1, TimeType)
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()
		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)
		BaseBuildMessageBytes(roWriter)

		roWriter.Write(Success)
		' BinaryWriter.Write(String) throws ArgumentNullException on Nothing, so the value
		' goes through IfNull with an empty-string fallback. The string goes out as a 7-bit
		' length prefix plus UTF-8 bytes, which is what ReadString expects. For example, "OK"
		' is written as 02 4F 4B.
		roWriter.Write(IfNull(Reason, ""))
		roWriter.Write(Volume)
		' LimitTicks and StopTicks are obsolete but still take four bytes each at this
		' position. Removing them would shift every later field for readers of either version.
		roWriter.Write(LimitTicks)
		roWriter.Write(StopTicks)
		roWriter.Write(Convert.ToInt32(TimeType))
		roWriter.Write(Convert.ToInt32(PriceType))
		roWriter.Write(IfNull(ExchangeOrderID, ""))
		roWriter.Write(Duration)
		roWriter.Write(WorkingVolume)
		roWriter.Write(TotalFillVolume)
		roWriter.Write(MaxShow)
		Message.WritePrice(roWriter, LimitPrice)
		Message.WritePrice(roWriter, StopPrice)

		Return roMemoryStream.ToArray
	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		' The reader must use UTF-8 like the writer. Otherwise the strings decode wrongly, and
		' multi-byte text can misplace the fields after them.
		Dim roReadStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roReadStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		' The reads follow BuildMessageBytes field for field. A payload shorter than the
		' layout makes BinaryReader throw EndOfStreamException instead of returning defaults.
		Success = roReader.ReadBoolean()
		Reason = roReader.ReadString()
		Volume = roReader.ReadInt32()
		LimitTicks = roReader.ReadInt32()
		StopTicks = roReader.ReadInt32()
		' CType does no validation. An integer with no matching TimeType member is kept as is,
		' and ToString in BuildMessageXML then prints the number instead of a name.
		TimeType = CType(roReader.ReadInt32(), TimeType)
		PriceType = CType(roReader.ReadInt32(), PriceType)
		ExchangeOrderID = roReader.ReadString()
		Duration = roReader.ReadInt32()
		WorkingVolume = roReader.ReadInt32()
		TotalFillVolume = roReader.ReadInt32()
		MaxShow = roReader.ReadInt32()
		' Prices were added in version 2, after every version-1 field, so a version-1 payload
		' ends at MaxShow. They are read only when MessageVersion is above 1, which keeps
		' older senders parseable. For an old payload LimitPrice and StopPrice keep their
		' current value, which InitMessageData does not set.
		If Me.MessageVersion > 1 Then
			Me.LimitPrice = Message.ReadPrice(roReader)
			Me.StopPrice = Message.ReadPrice(roReader)
		End If

	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String
		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Volume), Volume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitTicks), LimitTicks.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitPrice), LimitPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopTicks), StopTicks.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopPrice), StopPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TimeType), TimeType.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(PriceType), PriceType.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(ExchangeOrderID), ExchangeOrderID)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Duration), Duration.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(WorkingVolume), WorkingVolume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TotalFillVolume), TotalFillVolume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(MaxShow), MaxShow.ToString())

		Return roXMLMessageNode.OuterXml
	End Function
#End Region
End Class

''' <summary>
''' Same as MsgExOrderUpdateRevision but with dictionary tokens.
''' </summary>
Public Class MsgExOrderUpdateRevisionD
	Inherits MsgExOrderUpdateBaseD


#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Revisioned'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The Working Volume of The Update Revision
	''' </summary>
	Public Volume As Integer

	''' <summary>
	''' The limit price.
	''' </summary>
	Public LimitPrice As Price?

	''' <summary>
	''' The stop price.
	''' </summary>
	Public StopPrice As Price?

	''' <summary>
	''' The time-in-force of the order.
	''' </summary>
	Public TimeType As TimeType

    ''' <summary>
    '''  The initial order type of the order.
    ''' </summary>
	Public PriceType As PriceType

	''' <summary>
	''' The exchange order ID.
	''' </summary>
	Public ExchangeOrderID As String

	''' <summary>
	''' The open quantity.
	''' </summary>
	Public WorkingVolume As Integer

	''' <summary>
	''' The total volume of fills on this order
	''' </summary>
	Public TotalFillVolume As Integer

	''' <summary>
	''' The number of shares we want show in the market amongst ice bergs
	''' </summary>
	Public MaxShow As Integer

	''' <summary>
	''' Allows order to be pulled after some time has elapsed.
	''' </summary>
	Public Duration As Integer
#End Region


	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateRevisionD, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ExOrderUpdateRevisionD, piMessageVersion, mciMessageVersion, pbData)
	End Sub


	''' <summary>
	''' Conversion from the legacy revision message. It stamps this class's own version, not the
	''' source message's.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15", False)>
	Public Sub New(poMessage As MsgExOrderUpdateRevision)
		MyBase.New(MessageType.ExOrderUpdateRevisionD, mciMessageVersion)
		' LimitTicks and StopTicks have no counterpart in this class and are dropped. Only
		' LimitPrice and StopPrice carry over.
		CopyFrom(poMessage)
		Me.Success = poMessage.Success
		Me.Reason = poMessage.Reason
		Me.Volume = poMessage.Volume
		Me.LimitPrice = poMessage.LimitPrice
		Me.StopPrice = poMessage.StopPrice
		Me.TimeType = poMessage.TimeType
		Me.PriceType = poMessage.PriceType
		Me.ExchangeOrderID = poMessage.ExchangeOrderID
		Me.WorkingVolume = poMessage.WorkingVolume
		Me.TotalFillVolume = poMessage.TotalFillVolume
		Me.MaxShow = poMessage.MaxShow
		Me.Duration = poMessage.Duration
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
		Volume = -1
		ExchangeOrderID = ""
		WorkingVolume = -1
		TotalFillVolume = -1
		MaxShow = -1
		PriceType = CType(-1, PriceType)
		TimeType = CType(-1, TimeType)
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()

		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		BaseBuildMessageBytes(roWriter)

		Message.WriteBoolean(roWriter, Success)
		Message.WriteShortString(roWriter, Reason)
		Message.Write7BitInt(roWriter, Volume)
		Message.Write7BitPriceN(roWriter, LimitPrice)
		Message.Write7BitPriceN(roWriter, StopPrice)
		' TimeType and PriceType are written with IntSize.Byte and read back with the same
		' size. Changing the size on one side only misaligns every field after them.
		Message.WriteInt(roWriter, Convert.ToInt32(TimeType), Message.IntSize.Byte)
		Message.WriteInt(roWriter, Convert.ToInt32(PriceType), Message.IntSize.Byte)
		Message.WriteShortString(roWriter, ExchangeOrderID)
		Message.Write7BitInt(roWriter, Duration)
		Message.Write7BitInt(roWriter, WorkingVolume)
		Message.Write7BitInt(roWriter, TotalFillVolume)
		Message.Write7BitInt(roWriter, MaxShow)

		Return roMemoryStream.ToArray

	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roMemoryStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roMemoryStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Me.Success = Message.ReadBoolean(roReader)
		Me.Reason = Message.ReadShortString(roReader)
		Me.Volume = Message.Read7BitInt(roReader)
		Me.LimitPrice = Message.Read7BitPriceN(roReader)
		Me.StopPrice = Message.Read7BitPriceN(roReader)
		Me.TimeType = CType(Message.ReadInt(roReader, Message.IntSize.Byte), TimeType)
		Me.PriceType = CType(Message.ReadInt(roReader, Message.IntSize.Byte), PriceType)
		Me.ExchangeOrderID = Message.ReadShortString(roReader)
		Me.Duration = Message.Read7BitInt(roReader)
		Me.WorkingVolume = Message.Read7BitInt(roReader)
		Me.TotalFillVolume = Message.Read7BitInt(roReader)
		Me.MaxShow = Message.Read7BitInt(roReader)

	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String

		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Volume), Volume)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitPrice), LimitPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopPrice), StopPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TimeType), TimeType.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(PriceType), PriceType.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(ExchangeOrderID), ExchangeOrderID)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Duration), Duration)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(WorkingVolume), WorkingVolume)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TotalFillVolume), TotalFillVolume)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(MaxShow), MaxShow)

		Return roXMLMessageNode.OuterXml

	End Function
#End Region

End Class

''' <summary>
''' Used by the Exchange module to report that an order was successfully sent to the ExchangeAPI.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public Class MsgExOrderUpdateSent
	Inherits MsgExOrderUpdateBase

#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1


	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String
#End Region

	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateSent, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ExOrderUpdateSent, piMessageVersion, mciMessageVersion, pbData)
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()
		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		BaseBuildMessageBytes(roWriter)

		roWriter.Write(Success)
		' Same null guard as the other legacy messages. Reason is length-prefixed UTF-8, so an
		' empty string costs one byte (00).
		roWriter.Write(IfNull(Reason, ""))

		Return roMemoryStream.ToArray
	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roReadStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roReadStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Success = roReader.ReadBoolean()
		Reason = roReader.ReadString()
	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String
		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)

		Return roXMLMessageNode.OuterXml
	End Function
#End Region
End Class

''' <summary>
''' Same as MsgExOrderUpdateSent but with dictionary tokens.
''' </summary>
Public Class MsgExOrderUpdateSentD
	Inherits MsgExOrderUpdateBaseD


#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 2

	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Sentd'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The entries which instruction notes were modified.
	''' </summary>
	Public InstructionChanges As Dictionary(Of String, String)

#End Region


	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateSentD, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		' Version 1 payloads from this message lack InstructionChanges, so ParseMessageBytes
		' supplies an empty one.
		MyBase.New(MessageType.ExOrderUpdateSentD, piMessageVersion, mciMessageVersion, pbData)
	End Sub


	''' <summary>
	''' Conversion from the legacy sent message. Only Success and Reason exist on the source.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15", False)>
	Public Sub New(poMessage As MsgExOrderUpdateSent)
		MyBase.New(MessageType.ExOrderUpdateSentD, mciMessageVersion)
		' InstructionChanges is not copied because the legacy sent message has no such field.
		CopyFrom(poMessage)
		Me.Success = poMessage.Success
		Me.Reason = poMessage.Reason
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Me.Reason = ""
		' The dictionary is never left Nothing after initialisation, so BuildMessageBytes and
		' BuildMessageXML can use it directly.
		Me.InstructionChanges = New Dictionary(Of String, String)
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()

		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		' InstructionChanges was appended last for version 2. Anything added later must follow
		' it and be read behind its own version check.
		BaseBuildMessageBytes(roWriter)

		Message.WriteBoolean(roWriter, Me.Success)
		Message.WriteShortString(roWriter, Me.Reason)
		Message.WriteStringDictionary(roWriter, Me.InstructionChanges)

		Return roMemoryStream.ToArray

	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roMemoryStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roMemoryStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Me.Success = Message.ReadBoolean(roReader)
		Me.Reason = Message.ReadShortString(roReader)
		' A version-1 sender ends the payload after Reason. An empty dictionary is used rather
		' than Nothing, so BuildMessageXML's For Each and a later WriteStringDictionary still
		' work on an old message.
		If MessageVersion > 1 Then
			Me.InstructionChanges = Message.ReadStringDictionary(roReader)
		Else
			Me.InstructionChanges = New Dictionary(Of String, String)
		End If


	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String

		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		' Each entry becomes a Detail child with Key and Value attributes. An empty dictionary
		' still produces an empty InstructionChanges element.
		Dim roInstructionsChanged = roXMLDoc.CreateNode(XmlNodeType.Element, "InstructionChanges", "")
		roXMLMessageNode.AppendChild(roInstructionsChanged)

		For Each instruction In Me.InstructionChanges
			Dim roDetail = roXMLDoc.CreateNode(XmlNodeType.Element, "Detail", "")
			roInstructionsChanged.AppendChild(roDetail)
			XMLUtil.SaveAttribute(roDetail, "Key", instruction.Key)
			XMLUtil.SaveAttribute(roDetail, "Value", instruction.Value)
		Next

		Return roXMLMessageNode.OuterXml

	End Function
#End Region

End Class

''' <summary>
''' Used by the Exchange module to report a status change to an order.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public Class MsgExOrderUpdateStatus
	Inherits MsgExOrderUpdateBase

#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 2


	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The Working Volume of The Update Revision
	''' </summary>
	Public Volume As Integer

	''' <summary>
	''' The number of ticks the order is placed from the last trade
	''' this value is not used by the OMS.
	''' </summary>
	<Obsolete("Use Price Instead", False)>
	Public LimitTicks As Integer
	''' <summary>
	''' The limit price.
	''' </summary>
	Public LimitPrice As Price?

	''' <summary>
	''' The number of ticks the stop is placed from the last trade
	''' this value is not used by the OMS.
	''' </summary>
	<Obsolete("Use Price Instead", False)>
	Public StopTicks As Integer
	''' <summary>
	''' The stop price.
	''' </summary>
	Public StopPrice As Price?

	''' <summary>
	''' The initial time-in-force of the order.
	''' </summary>
	Public TimeType As TimeType

	''' <summary>
	'''  The initial order type of the order.
	''' </summary>
	Public PriceType As PriceType

	''' <summary>
	''' The exchange order ID.
	''' </summary>
	Public ExchangeOrderID As String

	''' <summary>
	''' The open quantity.
	''' </summary>
	Public WorkingVolume As Integer

	''' <summary>
	''' The total volume of fills on this order
	''' </summary>
	Public TotalFillVolume As Integer

	''' <summary>
	''' The current status of the order.
	''' </summary>
	Public Status As OrderStatus

	''' <summary>
	''' The number of shares we want show in the market amongst ice bergs
	''' </summary>
	Public MaxShow As Integer

	''' <summary>
	''' Allows order to be pulled after some time has elapsed.
	''' </summary>
	Public Duration As Integer
#End Region

	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateStatus, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ExOrderUpdateStatus, piMessageVersion, mciMessageVersion, pbData)
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		' Unlike the revision message, this method leaves TimeType, PriceType and Status
		' untouched.
		BaseInitMessageData()
		Reason = ""
		Volume = -1
		ExchangeOrderID = ""
		WorkingVolume = -1
		TotalFillVolume = -1
		MaxShow = -1
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()
		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)
		BaseBuildMessageBytes(roWriter)

		roWriter.Write(Success)
		roWriter.Write(IfNull(Reason, ""))
		roWriter.Write(Volume)
		' The obsolete tick fields stay in the stream for layout only. Their position is what
		' lets TimeType and the later fields line up with ParseMessageBytes.
		roWriter.Write(LimitTicks)
		roWriter.Write(StopTicks)
		roWriter.Write(Convert.ToInt32(TimeType))
		roWriter.Write(Convert.ToInt32(PriceType))
		roWriter.Write(IfNull(ExchangeOrderID, ""))
		' The order here differs from the revision message: WorkingVolume comes before Status,
		' and Duration comes after it. The two classes do not share a field sequence, so don't
		' copy one into the other.
		roWriter.Write(WorkingVolume)
		roWriter.Write(Convert.ToInt32(Status))
		roWriter.Write(Duration)
		roWriter.Write(TotalFillVolume)
		roWriter.Write(MaxShow)

		Message.WritePrice(roWriter, LimitPrice)
		Message.WritePrice(roWriter, StopPrice)
		Return roMemoryStream.ToArray
	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim roMemoryStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roMemoryStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Success = roReader.ReadBoolean()
		Reason = roReader.ReadString()
		Volume = roReader.ReadInt32()
		LimitTicks = roReader.ReadInt32()
		StopTicks = roReader.ReadInt32()
		TimeType = CType(roReader.ReadInt32(), TimeType)
		PriceType = CType(roReader.ReadInt32(), PriceType)
		ExchangeOrderID = roReader.ReadString()
		WorkingVolume = roReader.ReadInt32()
		' Unknown status codes are kept unchanged by CType rather than rejected.
		Status = CType(roReader.ReadInt32(), OrderStatus)
		Duration = roReader.ReadInt32()
		TotalFillVolume = roReader.ReadInt32()
		MaxShow = roReader.ReadInt32()
		' Same rule as the revision message: a version-1 status payload ends at MaxShow, so
		' the prices are read only for later versions and are otherwise left as they were.
		If MessageVersion > 1 Then
			LimitPrice = ReadPrice(roReader)
			StopPrice = ReadPrice(roReader)
		End If

	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String
		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Volume), Volume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitTicks), LimitTicks.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitPrice), LimitPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopTicks), StopTicks.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopPrice), StopPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TimeType), TimeType.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(PriceType), PriceType.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(ExchangeOrderID), ExchangeOrderID)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Duration), Duration.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(WorkingVolume), WorkingVolume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Status), Status.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TotalFillVolume), TotalFillVolume.ToString())
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(MaxShow), MaxShow.ToString())

		Return roXMLMessageNode.OuterXml
	End Function
#End Region
End Class

''' <summary>
''' Same as MsgExOrderUpdateStatus but with dictionary tokens.
''' </summary>
Public Class MsgExOrderUpdateStatusD
	Inherits MsgExOrderUpdateBaseD


#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The Working Volume of The Update Revision
	''' </summary>
	Public Volume As Integer

	''' <summary>
	''' The limit price.
	''' </summary>
	Public LimitPrice As Price?

	''' <summary>
	''' The stop price.
	''' </summary>
	Public StopPrice As Price?

	''' <summary>
	''' The time-in-force of the order.
	''' </summary>
	Public TimeType As TimeType

    ''' <summary>
    '''  The initial order type of the order.
    ''' </summary>
	Public PriceType As PriceType

	''' <summary>
	''' The exchange order ID.
	''' </summary>
	Public ExchangeOrderID As String

	''' <summary>
	''' The open quantity.
	''' </summary>
	Public WorkingVolume As Integer

	''' <summary>
	''' The total volume of fills on this order
	''' </summary>
	Public TotalFillVolume As Integer

	''' <summary>
	''' The order status.
	''' </summary>
	Public Status As OrderStatus

	''' <summary>
	''' The number of shares we want show in the market amongst ice bergs
	''' </summary>
	Public MaxShow As Integer

	''' <summary>
	''' Allows order to be pulled after some time has elapsed.
	''' </summary>
	Public Duration As Integer
#End Region

	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateStatusD, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ExOrderUpdateStatusD, piMessageVersion, mciMessageVersion, pbData)
	End Sub


	''' <summary>
	''' Converts a legacy status message. The result always carries this class's current
	''' version.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15", False)>
	Public Sub New(poMessage As MsgExOrderUpdateStatus)
		MyBase.New(MessageType.ExOrderUpdateStatusD, mciMessageVersion)
		' Every status field declared here is copied except the obsolete tick values, which
		' this class does not have.
		CopyFrom(poMessage)
		Me.Success = poMessage.Success
		Me.Reason = poMessage.Reason
		Me.Volume = poMessage.Volume
		Me.LimitPrice = poMessage.LimitPrice
		Me.StopPrice = poMessage.StopPrice
		Me.TimeType = poMessage.TimeType
		Me.PriceType = poMessage.PriceType
		Me.ExchangeOrderID = poMessage.ExchangeOrderID
		Me.WorkingVolume = poMessage.WorkingVolume
		Me.TotalFillVolume = poMessage.TotalFillVolume
		Me.Status = poMessage.Status
		Me.MaxShow = poMessage.MaxShow
		Me.Duration = poMessage.Duration
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
		Volume = -1
		ExchangeOrderID = ""
		WorkingVolume = -1
		TotalFillVolume = -1
		MaxShow = -1
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()

		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		BaseBuildMessageBytes(roWriter)

		Message.WriteBoolean(roWriter, Success)
		Message.WriteShortString(roWriter, Reason)
		Message.Write7BitInt(roWriter, Volume)
		Message.Write7BitPriceN(roWriter, LimitPrice)
		Message.Write7BitPriceN(roWriter, StopPrice)
		Message.WriteInt(roWriter, Convert.ToInt32(TimeType), Message.IntSize.Byte)
		Message.WriteInt(roWriter, Convert.ToInt32(PriceType), Message.IntSize.Byte)
		Message.WriteShortString(roWriter, ExchangeOrderID)
		' Status sits between WorkingVolume and Duration, the same relative place as in the
		' legacy status message. ParseMessageBytes reads in exactly this order.
		Message.Write7BitInt(roWriter, WorkingVolume)
		' Status also uses IntSize.Byte. Its size has to match the ReadInt call in
		' ParseMessageBytes, or Duration and everything after it come out wrong.
		Message.WriteInt(roWriter, Convert.ToInt32(Status), Message.IntSize.Byte)
		Message.Write7BitInt(roWriter, Duration)
		Message.Write7BitInt(roWriter, TotalFillVolume)
		Message.Write7BitInt(roWriter, MaxShow)

		Return roMemoryStream.ToArray

	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roMemoryStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roMemoryStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		Me.Success = Message.ReadBoolean(roReader)
		Me.Reason = Message.ReadShortString(roReader)
		Me.Volume = Message.Read7BitInt(roReader)
		Me.LimitPrice = Message.Read7BitPriceN(roReader)
		Me.StopPrice = Message.Read7BitPriceN(roReader)
		Me.TimeType = CType(Message.ReadInt(roReader, Message.IntSize.Byte), TimeType)
		Me.PriceType = CType(Message.ReadInt(roReader, Message.IntSize.Byte), PriceType)
		Me.ExchangeOrderID = Message.ReadShortString(roReader)
		Me.WorkingVolume = Message.Read7BitInt(roReader)
		Me.Status = CType(Message.ReadInt(roReader, Message.IntSize.Byte), OrderStatus)
		Me.Duration = Message.Read7BitInt(roReader)
		Me.TotalFillVolume = Message.Read7BitInt(roReader)
		Me.MaxShow = Message.Read7BitInt(roReader)

	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String

		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Volume), Volume)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(LimitPrice), LimitPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(StopPrice), StopPrice)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TimeType), TimeType.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(PriceType), PriceType.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(ExchangeOrderID), ExchangeOrderID)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Duration), Duration)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(WorkingVolume), WorkingVolume)
		' Status is saved as its numeric value here, while the legacy status message saves the
		' member name, so logs from the two differ in form.
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Status), CInt(Status))
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(TotalFillVolume), TotalFillVolume)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(MaxShow), MaxShow)

		Return roXMLMessageNode.OuterXml

	End Function
#End Region

End Class

''' <summary>
''' Status-text update carrying Success, Reason and ExchangeOrderID. Its layout is those three
''' fields after the base, using BinaryWriter's native encodings.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public Class MsgExOrderUpdateStatusText
	Inherits MsgExOrderUpdateBase

#Region " Class Data "
	''' <summary>
	''' The current message version.
	''' </summary>
	Private Const mciMessageVersion As Short = 1


	''' <summary>
	''' Indicates if order is 'Completed'.
	''' </summary>
	Public Success As Boolean

	''' <summary>
	''' The reason the order is being 'Pulled'.
	''' </summary>
	Public Reason As String

	''' <summary>
	''' The exchange order ID.
	''' </summary>
	Public ExchangeOrderID As String
#End Region
	''' <summary>
	''' Legacy message type constructor.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.ExOrderUpdateStatusText, mciMessageVersion)
	End Sub

	''' <summary>
	''' New constructor for receiving bytes from 
	''' a <see cref="Message"></see>.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.ExOrderUpdateStatusText, piMessageVersion, mciMessageVersion, pbData)
	End Sub

#Region " Message Methods "
	''' <summary>
	''' Initialize any variables to a default value.
	''' </summary>
	Protected Overloads Overrides Sub InitMessageData()
		BaseInitMessageData()
		Reason = ""
		ExchangeOrderID = ""
	End Sub

	''' <summary>
	''' Read only the data specific to this derived message class.
	''' </summary>
	''' <returns>The message data as an array of bytes.</returns>
	Protected Overloads Overrides Function BuildMessageBytes() As Byte()
		Dim roMemoryStream As New MemoryStream()
		Dim roWriter As New BinaryWriter(roMemoryStream, System.Text.Encoding.UTF8)

		BaseBuildMessageBytes(roWriter)

		roWriter.Write(Success)
		' Both strings are null-guarded before writing. They are read back with ReadString in
		' this same order, Reason first.
		roWriter.Write(IfNull(Reason, ""))
		roWriter.Write(IfNull(ExchangeOrderID, ""))

		Return roMemoryStream.ToArray
	End Function

	''' <summary>
	''' Build this message class from the message bytes.
	''' </summary>
	Protected Overloads Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim roReadStream As New MemoryStream(pbData)
		Dim roReader As New BinaryReader(roReadStream, System.Text.Encoding.UTF8)

		BaseParseMessageBytes(roReader)

		' The version-1 layout is fixed: a Boolean, then two length-prefixed strings. With no
		' version checks, any new field would have to go after ExchangeOrderID together with a
		' version bump.
		Success = roReader.ReadBoolean()
		Reason = roReader.ReadString()
		ExchangeOrderID = roReader.ReadString()
	End Sub

	''' <summary>
	''' Produces an XML string from Message Data.
	''' </summary>
	Protected Overloads Overrides Function BuildMessageXML() As String
		Dim roXMLDoc As New XmlDocument

		Dim roXMLMessageNode As XmlNode = roXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		roXMLDoc.AppendChild(roXMLMessageNode)

		BaseToXML(roXMLMessageNode)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Success), Success.ToString)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(Reason), Reason)
		XMLUtil.SaveAttribute(roXMLMessageNode, NameOf(ExchangeOrderID), ExchangeOrderID)

		Return roXMLMessageNode.OuterXml
	End Function
#End Region
End Class
