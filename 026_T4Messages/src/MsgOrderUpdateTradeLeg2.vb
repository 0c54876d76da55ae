' Wraps a MsgOrderUpdateTradeLeg in a versioned binary message. BuildMessageBytes writes the first
' block of base order fields, then the leg index, the trade fields, a second base block and the
' price. ParseMessageBytes reads the same sequence into a fresh inner object. Fields added in
' later message versions are read only when MessageVersion is high enough, so shorter payloads
' from older senders still parse. XML output is handed to the wrapped update.
Imports System.IO
Imports System.Text

<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgOrderUpdateTradeLeg2
	Inherits Message

	Private Const mciMessageVersion As Short = 4

	Public Update As MsgOrderUpdateTradeLeg

	Sub New()
		MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Sub New(poUpdate As MsgOrderUpdateTradeLeg)
		MyBase.New(MessageType.OrderUpdateTradeLeg2, MessageCategory.Order, mciMessageVersion)
		Me.Update = poUpdate
	End Sub

	Protected Overrides Sub InitMessageData()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		MsgOrderUpdateBase.BaseBuildMessageBytes2(lw, Update)

		' The leg index takes IntSize.Byte here, and ParseMessageBytes must read it with the same
		' size or every later field shifts.
		WriteInt(lw, Update.LegIndex, IntSize.Byte)

		lw.Write(Update.Volume)
		lw.Write(Update.Ticks)
		WriteShortString(lw, Update.ExchangeTradeID)
		WriteShortString(lw, Update.ContraTrader)
		WriteShortString(lw, Update.ContraBroker)
		lw.Write(Update.ResidualVolume)
		' TradeDate travels as its Int64 tick count and is rebuilt with New Date(ticks), which
		' keeps the instant but not the DateTimeKind.
		lw.Write(Update.TradeDate.Ticks)
		lw.Write(Update.SequenceOrder)

		MsgOrderUpdateBase.BaseBuildMessageBytes3(lw, Update)

		WritePrice(lw, Update.Price)

		Return (lo.ToArray())
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)

		' Each parse builds a new inner update, so a reused message never mixes fields from two
		' payloads.
		Update = New MsgOrderUpdateTradeLeg

		MsgOrderUpdateBase.BaseParseMessageBytes2(lr, Update)

		Update.LegIndex = ReadInt(lr, IntSize.Byte)

		Update.Volume = lr.ReadInt32
		Update.Ticks = lr.ReadInt32
		Update.ExchangeTradeID = ReadShortString(lr)
		Update.ContraTrader = ReadShortString(lr)
		Update.ContraBroker = ReadShortString(lr)
		Update.ResidualVolume = lr.ReadInt32
		Update.TradeDate = New Date(lr.ReadInt64)

		' Each gate matches one append in BuildMessageBytes. For example, a version 3 payload
		' reads SequenceOrder and the second base block but stops before Price, which keeps its
		' default.
		If (Me.MessageVersion > 1) Then
			Update.SequenceOrder = lr.ReadInt32
		End If

		If (Me.MessageVersion > 2) Then
			MsgOrderUpdateBase.BaseParseMessageBytes3(lr, Update)
		End If

		If (Me.MessageVersion > 3) Then
			Update.Price = ReadPrice(lr)
		End If

	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Return (Update.ToXML)
	End Function

End Class
