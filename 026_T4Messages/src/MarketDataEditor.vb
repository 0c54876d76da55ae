' Turns market-depth messages into readable System.Diagnostics.Trace lines, optionally restricted
' to one market ID. Every write goes under the instance's tracer category. The Depth overloads
' first pass each message through GetSupportedMessage and cast it to MsgMarketDepthD. They then
' log a header, each side of the book, trade data and best prices, and can also log the serialised
' bytes; the binary path hands those bytes to Value, which walks a packet header with ReadInt,
' ReadBoolean and ReadShortString. A spread overload combines leg books row by row into synthetic
' spread prices, while Label, LabelWithNotification and StackTrace are free-form logging helpers
' sharing the same tracer, filter and prefix state.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Diagnostics
Imports System.Text
Imports System.Threading


''' <summary>
''' <para>   MarketDataEditor
''' </para></summary>

Public Class MarketDataEditor

#Region "Declarations - MarketDataEditor"

#End Region

#Region "Declarations - MarketDataEditor - Private Variables"

	''' <summary>
	''' Category string passed to the Trace.WriteLine calls in this class. The literal default
	''' "MarketDataEditor" is also compared against in StackTrace to tell whether a caller has set a
	''' custom category.
	''' </summary>
	Private msMarketDataEditorTracer As String = "MarketDataEditor"
	''' <summary>
	''' When non-blank, Depth and DepthOnly compare each message's MarketID against this value
	''' exactly as stored. A mismatch makes them return False without logging that message.
	''' </summary>
	Private msOnlyMarketID As String = Nothing
	''' <summary>
	''' Text placed in front of the label when LabelWithNotification builds a notification; ignored
	''' while blank.
	''' </summary>
	Private msNotificationPrefix As String = Nothing

#End Region

#Region "Instance Functions - MarketDataEditor"

	''' <summary>
	''' Byte widths that ReadInt uses to decide how many bytes to consume. Header bytes in Value are
	''' cast to this enum, so a width outside 1, 2, 4 or 8 still reads, through ReadInt's Case Else,
	''' as 4 bytes.
	''' </summary>
	Private Enum IntSize
		[Byte] = 1
		[Short] = 2
		Int = 4
		[Long] = 8
	End Enum

	''' <summary>
	''' Category names available to callers of Trace. The exception handlers in this class write
	''' under gcsWarningCategory, so failures appear separately from the normal tracer output.
	''' </summary>
	Public Class Category
		Public Const gcsCategory As String = "Info"
		Public Const gcsInfoCategory As String = "Info"
		Public Const gcsWarningCategory As String = "Warning"
		Public Const gcsErrorCategory As String = "Error"
		Public Const gcsEmailCategory As String = "EMail"
		Public Const gcsTxtMsgCategory As String = "TxtMsg"
	End Class

	''' <summary>
	''' Leaves the tracer at its "MarketDataEditor" default and both the prefix and the market
	''' filter unset, so every market is logged.
	''' </summary>
	Public Sub New()
		msOnlyMarketID = Nothing
	End Sub

	''' <summary>
	''' A blank or Nothing argument keeps the default category rather than replacing it with an
	''' empty one.
	''' </summary>
	Public Sub New(ByVal psMarketDataEditorTracer As String)
		If Not String.IsNullOrWhiteSpace(psMarketDataEditorTracer) Then
			msMarketDataEditorTracer = psMarketDataEditorTracer
		End If
	End Sub

	''' <summary>
	''' Each argument is applied only when non-blank, so passing Nothing for one keeps that setting
	''' at its default.
	''' </summary>
	Public Sub New(ByVal psMarketDataEditorTracer As String, ByVal psNotificationPrefix As String)
		If Not String.IsNullOrWhiteSpace(psMarketDataEditorTracer) Then
			msMarketDataEditorTracer = psMarketDataEditorTracer
		End If
		If Not String.IsNullOrWhiteSpace(psNotificationPrefix) Then
			msNotificationPrefix = psNotificationPrefix
		End If
	End Sub

	''' <summary>
	''' The market ID is trimmed so that stray spaces cannot make the exact comparison in Depth
	''' reject every message; a blank value leaves filtering off.
	''' </summary>
	Public Sub New(ByVal psMarketDataEditorTracer As String, ByVal psNotificationPrefix As String, ByVal psOnlyMarketID As String)
		If Not String.IsNullOrWhiteSpace(psMarketDataEditorTracer) Then
			msMarketDataEditorTracer = psMarketDataEditorTracer
		End If
		If Not String.IsNullOrWhiteSpace(psNotificationPrefix) Then
			msNotificationPrefix = psNotificationPrefix
		End If
		If Not String.IsNullOrWhiteSpace(psOnlyMarketID) Then
			msOnlyMarketID = psOnlyMarketID.Trim
		End If
	End Sub

	''' <summary>
	''' Unlike the constructors, the setter stores any value, including Nothing or an empty string,
	''' and later writes use it as given.
	''' </summary>
	Public Property Tracer() As String
		Get
			Return msMarketDataEditorTracer
		End Get
		Set(ByVal value As String)
			msMarketDataEditorTracer = value
		End Set
	End Property

	''' <summary>
	''' The setter stores the value untrimmed, so the Depth filter compares against it with any
	''' surrounding spaces included.
	''' </summary>
	Public Property MarketID() As String
		Get
			Return msOnlyMarketID
		End Get
		Set(ByVal value As String)
			msOnlyMarketID = value
		End Set
	End Property

	''' <summary>
	''' Read by LabelWithNotification each time it builds a notification, so a change here affects
	''' only later notifications.
	''' </summary>
	Public Property NotificationPrefix() As String
		Get
			Return msNotificationPrefix
		End Get
		Set(ByVal value As String)
			msNotificationPrefix = value
		End Set
	End Property

	''' <summary>
	''' Returns True when poUpdate is Nothing (nothing is written) or when all lines were written.
	''' It returns False when the market filter rejects the message or any step throws. Each line
	''' starts with the market ID, or "ID:label" when psEditLabel is given; for example market "ABC"
	''' with label "Before" gives "ABC:Before - Bid (...)". The optional flags add best-price, hex
	''' and Base64 lines.
	''' </summary>
	Public Function [Depth](ByVal poUpdate As Message, Optional ByVal psEditLabel As String = Nothing, Optional ByVal pbBestParams As Boolean = False, Optional ByVal pbBinaryData As Boolean = False, Optional ByVal pbEncodedBinaryData As Boolean = False) As Boolean
		Try
			If (poUpdate IsNot Nothing) Then
				' The cast throws when the message is neither a MarketDepth2 (converted by
				' GetSupportedMessage) nor already a MsgMarketDepthD. The Catch below logs a
				' warning and returns False.
				Dim loMarketDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(poUpdate), MsgMarketDepthD)
				If Not String.IsNullOrWhiteSpace(msOnlyMarketID) AndAlso loMarketDepth.MarketID <> msOnlyMarketID Then
					Return False
				End If
				Dim lsMarketID As String = loMarketDepth.MarketID
				If Not String.IsNullOrWhiteSpace(psEditLabel) Then
					lsMarketID = String.Concat(lsMarketID, ":", psEditLabel)
				End If
				' Header line: Time is shown down to seven fractional-second digits and TagAge
				' with three decimals, followed by mode, level count, change fields and
				' MarketIdent.
				Trace.WriteLine(String.Format("{0} - PacketTime [{1:dd MMM yyyy HH:mm:ss.fffffff}] Age ({2:#0.000}) Mode ({3}) DepthLevels ({4}) ChangeBuffer ({5}) ChangeLevel ({6}) MarketIdent ({7})" _
				, lsMarketID, loMarketDepth.Time, loMarketDepth.TagAge, loMarketDepth.GetMode().Mode, loMarketDepth.DepthLevels, loMarketDepth.ChangeBuffer, loMarketDepth.ChangeLevel, loMarketDepth.MarketIdent) _
				, msMarketDataEditorTracer)
				' Bids:
				Dim lsBids As String = Nothing
				' Each side is accumulated as "(price,volume) " pairs, so bids 100 x 5 and 99 x 3
				' give "(100,5) (99,3) ". An empty side leaves the string Nothing, and the
				' whitespace check below then skips the line.
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Bids
					lsBids = lsBids & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
				Next
				If Not String.IsNullOrWhiteSpace(lsBids) Then
					Trace.WriteLine(String.Format("{0} - Bid {1}", lsMarketID, lsBids), msMarketDataEditorTracer)
				End If

				' Offers:
				Dim lsOffers As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Offers
					lsOffers = lsOffers & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
				Next
				If Not String.IsNullOrWhiteSpace(lsOffers) Then
					Trace.WriteLine(String.Format("{0} - Offer {1}", lsMarketID, lsOffers), msMarketDataEditorTracer)
				End If

				' Implied Bids:
				Dim lsImpliedBids As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedBids
					lsImpliedBids = lsImpliedBids & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
				Next
				If Not String.IsNullOrWhiteSpace(lsImpliedBids) Then
					Trace.WriteLine(String.Format("{0} - ImpliedBid {1}", lsMarketID, lsImpliedBids), msMarketDataEditorTracer)
				End If
				' Implied Offers:
				Dim lsImpliedOffers As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedOffers
					lsImpliedOffers = lsImpliedOffers & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
				Next
				If Not String.IsNullOrWhiteSpace(lsImpliedOffers) Then
					Trace.WriteLine(String.Format("{0} - ImpliedOffer {1}", lsMarketID, lsImpliedOffers), msMarketDataEditorTracer)
				End If

				' Trade Data:
				Dim loTradeData As MsgMarketDepthD.TradeData = loMarketDepth.GetTrade()
				' The trade line is written only when GetTrade returns an object, with its ten
				' fields in a fixed positional order and no field names.
				If (loTradeData IsNot Nothing) Then
					Trace.WriteLine(String.Format("{0} - TradeData - ({1},{2},{3},{4},{5},{6},{7},{8},{9},{10})" _
					, lsMarketID, loTradeData.TotalTradedVolume.ToString, loTradeData.TotalTradeCount.ToString, loTradeData.LastTradePrice.ToString, loTradeData.LastTradeVolume.ToString, loTradeData.LastTradeTotalVolume.ToString, loTradeData.LastTradeSpdPrice.ToString, loTradeData.LastTradeSpdVolume.ToString, loTradeData.LastTradeSpdTotalVolume.ToString, loTradeData.DueToSpread.ToString, loTradeData.AtBidOrOffer.ToString) _
					, msMarketDataEditorTracer)
				End If

				' Best Orders:
				If pbBestParams Then
					' Each best price is tested for Nothing before its Price and Volume are read,
					' because any of the six may be absent when that side of the book is empty.
					If (loMarketDepth.GetDepth.BestRealBid IsNot Nothing) Then
						Trace.WriteLine(String.Format("{0} - BestRealBid - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealBid.Price.ToString, loMarketDepth.GetDepth().BestRealBid.Volume.ToString), msMarketDataEditorTracer)
					End If
					If loMarketDepth.GetDepth().BestRealOffer IsNot Nothing Then
						Trace.WriteLine(String.Format("{0} - BestRealOffer - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealOffer.Price.ToString, loMarketDepth.GetDepth().BestRealOffer.Volume.ToString), msMarketDataEditorTracer)
					End If
					If (loMarketDepth.GetDepth().BestImpliedBid IsNot Nothing) Then
						Trace.WriteLine(String.Format("{0} - BestImpliedBid - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestImpliedBid.Volume.ToString), msMarketDataEditorTracer)
					End If
					If loMarketDepth.GetDepth().BestImpliedOffer IsNot Nothing Then
						Trace.WriteLine(String.Format("{0} - BestImpliedOffer - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
					End If
					If (loMarketDepth.GetDepth().BestRealAndImpliedBid IsNot Nothing) Then
						Trace.WriteLine(String.Format("{0} - BestRealAndImpliedBid - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedBid.Volume.ToString), msMarketDataEditorTracer)
					End If
					If loMarketDepth.GetDepth().BestRealAndImpliedOffer IsNot Nothing Then
						Trace.WriteLine(String.Format("{0} - BestRealAndImpliedOffer - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
					End If
				End If

				' Binary:
				If pbBinaryData Then
					' Value receives Nothing as its second label, so its line is prefixed "ID -
					' Packet:" with no suffix. ToMessage is called again for each of the three
					' binary outputs.
					Value(lsMarketID, Nothing, loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)
					' BitConverter.ToString gives dash-separated hex pairs, for example bytes 10
					' and 255 become "0A-FF".
					Trace.WriteLine(String.Format("{0} - PacketHex - ({1})", lsMarketID, BitConverter.ToString(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
				End If
				If pbEncodedBinaryData Then
					' The same serialised bytes written as Base64, a compact form that can be
					' copied and decoded elsewhere.
					Trace.WriteLine(String.Format("{0} - EncodedBytes - ({1})", lsMarketID, Convert.ToBase64String(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
				End If
			Else
				Return True
			End If
			Return True
		Catch ex As Exception
			' The warning goes under the Warning category, not the tracer category, and its text
			' starts with the tracer name so the source can still be identified.
			Trace.WriteLine(String.Format("{0} - Exception: {1}", msMarketDataEditorTracer, ex.ToString), Category.gcsWarningCategory)
			Return False
		End Try
	End Function
	''' <summary>
	''' Applies the same filter and the same Nothing and exception rules as the single-message
	''' Depth. It writes only the four book sides, with no header, trade, best-price or binary
	''' lines. It builds the text with &amp; instead of String.Concat, which gives identical output.
	''' </summary>
	Public Function DepthOnly(ByVal poUpdate As Message, Optional ByVal psEditLabel As String = Nothing) As Boolean
		Try
			If (poUpdate IsNot Nothing) Then
				Dim loMarketDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(poUpdate), MsgMarketDepthD)
				If Not String.IsNullOrWhiteSpace(msOnlyMarketID) AndAlso loMarketDepth.MarketID <> msOnlyMarketID Then
					Return False
				End If
				Dim lsMarketID As String = loMarketDepth.MarketID
				If Not String.IsNullOrWhiteSpace(psEditLabel) Then
					lsMarketID = lsMarketID & ":" & psEditLabel
				End If
				' Bids:
				Dim lsBids As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Bids
					lsBids = lsBids & "(" & lRow.Price.ToString & "," & lRow.Volume.ToString & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsBids) Then
					Trace.WriteLine(String.Format("{0} - Bid {1}", lsMarketID, lsBids), msMarketDataEditorTracer)
				End If

				' Offers:
				Dim lsOffers As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Offers
					lsOffers = lsOffers & "(" & lRow.Price.ToString & "," & lRow.Volume.ToString & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsOffers) Then
					Trace.WriteLine(String.Format("{0} - Offer {1}", lsMarketID, lsOffers), msMarketDataEditorTracer)
				End If

				' Implied Bids:
				Dim lsImpliedBids As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedBids
					lsImpliedBids = lsImpliedBids & "(" & lRow.Price.ToString & "," & lRow.Volume.ToString & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsImpliedBids) Then
					Trace.WriteLine(String.Format("{0} - ImpliedBid {1}", lsMarketID, lsImpliedBids), msMarketDataEditorTracer)
				End If
				' Implied Offers:
				Dim lsImpliedOffers As String = Nothing
				For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedOffers
					lsImpliedOffers = lsImpliedOffers & "(" & lRow.Price.ToString & "," & lRow.Volume.ToString & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsImpliedOffers) Then
					Trace.WriteLine(String.Format("{0} - ImpliedOffer {1}", lsMarketID, lsImpliedOffers), msMarketDataEditorTracer)
				End If
			Else
				Return True
			End If
			Return True
		Catch ex As Exception
			Trace.WriteLine(String.Format("{0} - Exception: {1}", msMarketDataEditorTracer, ex.ToString), Category.gcsWarningCategory)
			Return False
		End Try
	End Function

	''' <summary>
	''' Logs a current and a previous message, tagging their lines ":C" and ":P" respectively (for
	''' example "Bid:C" and "Bid:P"). Unlike the single-message form, it returns False when either
	''' message is Nothing. The current message is written first. If the filter then rejects the
	''' previous message, False is returned after the current lines have already been written.
	''' </summary>
	Public Function [Depth](ByVal poPreviousUpdate As Message, ByVal poCurrentUpdate As Message, Optional ByVal psEditLabel As String = Nothing, Optional ByVal pbBestParams As Boolean = False, Optional ByVal pbBinaryData As Boolean = False, Optional ByVal pbEncodedBinaryData As Boolean = False) As Boolean
		Try
			If (poCurrentUpdate IsNot Nothing) AndAlso (poPreviousUpdate IsNot Nothing) Then
				If (poCurrentUpdate IsNot Nothing) Then
					Dim loMarketDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(poCurrentUpdate), MsgMarketDepthD)
					If Not String.IsNullOrWhiteSpace(msOnlyMarketID) AndAlso loMarketDepth.MarketID <> msOnlyMarketID Then
						Return False
					End If
					Dim lsMarketID As String = loMarketDepth.MarketID
					If Not String.IsNullOrWhiteSpace(psEditLabel) Then
						lsMarketID = String.Concat(lsMarketID, ":", psEditLabel)
					End If
					Trace.WriteLine(String.Format("{0} - PacketTime [{1:dd MMM yyyy HH:mm:ss.fffffff}] Age ({2:#0.000}) Mode ({3}) DepthLevels ({4}) ChangeBuffer ({5}) ChangeLevel ({6}) MarketIdent ({7})" _
				, lsMarketID, loMarketDepth.Time, loMarketDepth.TagAge, loMarketDepth.GetMode().Mode, loMarketDepth.DepthLevels, loMarketDepth.ChangeBuffer, loMarketDepth.ChangeLevel, loMarketDepth.MarketIdent) _
				, msMarketDataEditorTracer)
					' Bids C:
					Dim lsBidsC As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Bids
						lsBidsC = lsBidsC & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsBidsC) Then
						Trace.WriteLine(String.Format("{0} - Bid:C {1}", lsMarketID, lsBidsC), msMarketDataEditorTracer)
					End If

					' Offers C:
					Dim lsOffersC As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Offers
						lsOffersC = lsOffersC & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsOffersC) Then
						Trace.WriteLine(String.Format("{0} - Offer:C {1}", lsMarketID, lsOffersC), msMarketDataEditorTracer)
					End If

					' Implied Bids C:
					Dim lsImpliedBidsC As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedBids
						lsImpliedBidsC = lsImpliedBidsC & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsImpliedBidsC) Then
						Trace.WriteLine(String.Format("{0} - ImpliedBid:C {1}", lsMarketID, lsImpliedBidsC), msMarketDataEditorTracer)
					End If

					' Implied Offers C:
					Dim lsImpliedOffersC As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedOffers
						lsImpliedOffersC = lsImpliedOffersC & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsImpliedOffersC) Then
						Trace.WriteLine(String.Format("{0} - ImpliedOffer:C {1}", lsMarketID, lsImpliedOffersC), msMarketDataEditorTracer)
					End If

					' Trade Data C:
					Dim loTradeData As MsgMarketDepthD.TradeData = loMarketDepth.GetTrade()
					If (loTradeData IsNot Nothing) Then
						Trace.WriteLine(String.Format("{0} - TradeData:C - ({1},{2},{3},{4},{5},{6},{7},{8},{9},{10})" _
						, lsMarketID, loTradeData.TotalTradedVolume.ToString, loTradeData.TotalTradeCount.ToString, loTradeData.LastTradePrice.ToString, loTradeData.LastTradeVolume.ToString, loTradeData.LastTradeTotalVolume.ToString, loTradeData.LastTradeSpdPrice.ToString, loTradeData.LastTradeSpdVolume.ToString, loTradeData.LastTradeSpdTotalVolume.ToString, loTradeData.DueToSpread.ToString, loTradeData.AtBidOrOffer.ToString) _
						, msMarketDataEditorTracer)
					End If

					' Best Orders C:
					If pbBestParams Then
						If (loMarketDepth.GetDepth.BestRealBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestRealBid:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealBid.Price.ToString, loMarketDepth.GetDepth().BestRealBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestRealOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestRealOffer:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealOffer.Price.ToString, loMarketDepth.GetDepth().BestRealOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
						If (loMarketDepth.GetDepth().BestImpliedBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestImpliedBid:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestImpliedBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestImpliedOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestImpliedOffer:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
						If (loMarketDepth.GetDepth().BestRealAndImpliedBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestRealAndImpliedBid:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestRealAndImpliedOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestRealAndImpliedOffer:C - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
					End If

					' Binary:
					If pbBinaryData Then
						' Passing "C" makes Value's line read "ID - Packet:C", so binary dumps of
						' the two messages can be told apart.
						Value(lsMarketID, "C", loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)
						Trace.WriteLine(String.Format("{0} - PacketHex:C - ({1})", lsMarketID, BitConverter.ToString(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
					End If
					If pbEncodedBinaryData Then
						Trace.WriteLine(String.Format("{0} - EncodedBytes:C - ({1})", lsMarketID, Convert.ToBase64String(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
					End If

				End If
				' Repeats the same steps for the previous message, with ":P" tags. Any change to
				' the current-message block should normally be mirrored here to keep the two
				' outputs aligned.
				If (poPreviousUpdate IsNot Nothing) Then
					Dim loMarketDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(poPreviousUpdate), MsgMarketDepthD)
					If Not String.IsNullOrWhiteSpace(msOnlyMarketID) AndAlso loMarketDepth.MarketID <> msOnlyMarketID Then
						Return False
					End If
					Dim lsMarketID As String = loMarketDepth.MarketID
					If Not String.IsNullOrWhiteSpace(psEditLabel) Then
						lsMarketID = String.Concat(lsMarketID, ":", psEditLabel)
					End If
					Trace.WriteLine(String.Format("{0} - PacketTime [{1:dd MMM yyyy HH:mm:ss.fffffff}] Age ({2:#0.000}) Mode ({3}) DepthLevels ({4}) ChangeBuffer ({5}) ChangeLevel ({6}) MarketIdent ({7})" _
				, lsMarketID, loMarketDepth.Time, loMarketDepth.TagAge, loMarketDepth.GetMode().Mode, loMarketDepth.DepthLevels, loMarketDepth.ChangeBuffer, loMarketDepth.ChangeLevel, loMarketDepth.MarketIdent) _
				, msMarketDataEditorTracer)
					' Bids P:
					Dim lsBidsP As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Bids
						lsBidsP = lsBidsP & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsBidsP) Then
						Trace.WriteLine(String.Format("{0} - Bid:P {1}", lsMarketID, lsBidsP), msMarketDataEditorTracer)
					End If

					' Offers P:
					Dim lsOffersP As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().Offers
						lsOffersP = lsOffersP & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsOffersP) Then
						Trace.WriteLine(String.Format("{0} - Offer:P {1}", lsMarketID, lsOffersP), msMarketDataEditorTracer)
					End If

					' Implied Bids P:
					Dim lsImpliedBidsP As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedBids
						lsImpliedBidsP = lsImpliedBidsP & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsImpliedBidsP) Then
						Trace.WriteLine(String.Format("{0} - ImpliedBid:P {1}", lsMarketID, lsImpliedBidsP), msMarketDataEditorTracer)
					End If

					' Implied Offers P:
					Dim lsImpliedOffersP As String = Nothing
					For Each lRow As MsgMarketDepthD.DepthLine In loMarketDepth.GetDepth().ImpliedOffers
						lsImpliedOffersP = lsImpliedOffersP & String.Concat("(", lRow.Price.ToString, ",", lRow.Volume.ToString, ") ")
					Next
					If Not String.IsNullOrWhiteSpace(lsImpliedOffersP) Then
						Trace.WriteLine(String.Format("{0} - ImpliedOffer:P {1}", lsMarketID, lsImpliedOffersP), msMarketDataEditorTracer)
					End If

					' Trade Data P:
					Dim loTradeData As MsgMarketDepthD.TradeData = loMarketDepth.GetTrade()
					If (loTradeData IsNot Nothing) Then
						Trace.WriteLine(String.Format("{0} - TradeData:P - ({1},{2},{3},{4},{5},{6},{7},{8},{9},{10})" _
						, lsMarketID, loTradeData.TotalTradedVolume.ToString, loTradeData.TotalTradeCount.ToString, loTradeData.LastTradePrice.ToString, loTradeData.LastTradeVolume.ToString, loTradeData.LastTradeTotalVolume.ToString, loTradeData.LastTradeSpdPrice.ToString, loTradeData.LastTradeSpdVolume.ToString, loTradeData.LastTradeSpdTotalVolume.ToString, loTradeData.DueToSpread.ToString, loTradeData.AtBidOrOffer.ToString) _
						, msMarketDataEditorTracer)
					End If

					' Best Orders P:
					If pbBestParams Then
						If (loMarketDepth.GetDepth.BestRealBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestRealBid:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealBid.Price.ToString, loMarketDepth.GetDepth().BestRealBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestRealOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestRealOffer:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealOffer.Price.ToString, loMarketDepth.GetDepth().BestRealOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
						If (loMarketDepth.GetDepth().BestImpliedBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestImpliedBid:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestImpliedBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestImpliedOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestImpliedOffer:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
						If (loMarketDepth.GetDepth().BestRealAndImpliedBid IsNot Nothing) Then
							Trace.WriteLine(String.Format("{0} - BestRealAndImpliedBid:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedBid.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedBid.Volume.ToString), msMarketDataEditorTracer)
						End If
						If loMarketDepth.GetDepth().BestRealAndImpliedOffer IsNot Nothing Then
							Trace.WriteLine(String.Format("{0} - BestRealAndImpliedOffer:P - ({1},{2})", lsMarketID, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Price.ToString, loMarketDepth.GetDepth().BestRealAndImpliedOffer.Volume.ToString), msMarketDataEditorTracer)
						End If
					End If

					' Binary:
					If pbBinaryData Then
						Value(lsMarketID, "P", loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)
						Trace.WriteLine(String.Format("{0} - PacketHex:P - ({1})", lsMarketID, BitConverter.ToString(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
					End If
					If pbEncodedBinaryData Then
						Trace.WriteLine(String.Format("{0} - EncodedBytes:P - ({1})", lsMarketID, Convert.ToBase64String(loMarketDepth.ToMessage(DepthLevels.AllLevels).Bytes)), msMarketDataEditorTracer)
					End If

				End If
			Else
				' Reached when either message is Nothing; nothing is logged in that case.
				Return False
			End If
			Return True
		Catch ex As Exception
			Trace.WriteLine(String.Format("{0} - Exception: {1}", msMarketDataEditorTracer, ex.ToString), Category.gcsWarningCategory)
			Return False
		End Try
	End Function

	''' <summary>
	''' First logs every leg through the single-message Depth, then prints a synthetic spread book
	''' built from the legs' rows. It returns False when the spread ID is blank or either list is
	''' empty. A Nothing list, or a plLegSides shorter than plLegs, throws inside the Try, so the
	''' method logs a warning and returns False.
	''' </summary>
	Public Function [Depth](ByVal psSpreadMarketID As String, ByVal plLegs As List(Of Message), ByVal plLegSides As List(Of Integer), Optional ByVal plLegQuantityRatios As List(Of Integer) = Nothing, Optional ByVal plLegPriceMultipliers As List(Of Double) = Nothing) As Boolean
		Try

			If Not String.IsNullOrWhiteSpace(psSpreadMarketID) AndAlso plLegs.Count > 0 AndAlso plLegSides.Count > 0 Then
				' Print Legs
				For Each loLeg As Message In plLegs
					Dim loDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(loLeg), MsgMarketDepthD)
					' Each leg is labelled "SPREAD:LEG", where SPREAD is the spread ID and LEG the
					' leg's market ID. The leg call still applies the instance market filter, so
					' legs that do not match it are skipped silently, since the return value is
					' ignored.
					Depth(loLeg, psSpreadMarketID & ":" & loDepth.MarketID)
				Next

				' Print Spread Book
				' Bids:
				Dim liMinBidRows As Integer = 11
				' The number of spread rows is the smallest bid count across the legs, starting
				' from 11. Legs with 5 and 3 bids give 3 rows; legs that all have 20 bids give 11.
				' A leg with no bids gives 0 rows, so no SpreadBids line is written.
				For Each loLeg As Message In plLegs
					Dim loLegDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(loLeg), MsgMarketDepthD)
					liMinBidRows = Math.Min(loLegDepth.GetDepth().Bids.Count, liMinBidRows)
				Next
				Dim lsSpreadBids As String = Nothing
				For liDepthRow As Integer = 0 To liMinBidRows - 1
					Dim loBidPrice As Price = Price.Zero
					' The row volume starts at -1 and takes the maximum over the legs. A row where
					' no leg contributes would therefore show -1.
					Dim liBidVolume As Integer = -1
					Dim liLeg As Integer = -1
					For Each loLeg As Message In plLegs
						liLeg += 1
						Dim llLegBids As List(Of MsgMarketDepthD.DepthLine) = DirectCast(GetSupportedMessage(loLeg), MsgMarketDepthD).GetDepth().Bids
						' Row indexes below the minimum count exist in every leg, so this check
						' only guards the index before the leg row is read.
						If llLegBids IsNot Nothing AndAlso liDepthRow < llLegBids.Count Then
							Dim liRatio As Integer = 1
							' The price weight is the leg's quantity ratio, multiplied by its
							' price multiplier when both lists cover this leg; the multiplier is
							' never used without a ratio. Convert.ToInt32 rounds halves to even,
							' so a ratio of 1 with multiplier 2.5 gives 2, while a ratio of 2 with
							' multiplier 0.5 gives 1.
							If (plLegQuantityRatios IsNot Nothing) AndAlso (liLeg < plLegQuantityRatios.Count) Then
								liRatio = plLegQuantityRatios(liLeg)
								If (plLegPriceMultipliers IsNot Nothing) AndAlso (liLeg < plLegPriceMultipliers.Count) Then
									liRatio = Convert.ToInt32(liRatio * plLegPriceMultipliers(liLeg))
								End If
							End If
							' Adds price x side x weight through the Price type's operators. For
							' example, leg 0 at 100 with side 1 and leg 1 at 98 with side -1, both
							' with weight 1, give a spread bid of 2.
							loBidPrice = loBidPrice + (llLegBids(liDepthRow).Price * plLegSides(liLeg) * liRatio)
							Dim liQtyRatio As Integer = 1
							If (plLegQuantityRatios IsNot Nothing) AndAlso (liLeg < plLegQuantityRatios.Count) Then
								liQtyRatio = plLegQuantityRatios(liLeg)
							End If
							' Leg volume is divided by the quantity ratio alone (no price
							' multiplier) and rounded, and the row keeps the largest result.
							' Volumes 10 and 6 with ratios 1 and 2 give 10 and 3, so the row shows
							' 10. A ratio of 0 makes the division infinite, so Convert.ToInt32
							' throws and the method returns False.
							liBidVolume = Math.Max(Convert.ToInt32(CDbl(llLegBids(liDepthRow).Volume) / CDbl(liQtyRatio)), liBidVolume)

						End If

					Next
					' Every row within the minimum count is appended, so the output has exactly
					' that many "(price,volume)" pairs.
					lsSpreadBids = lsSpreadBids & "(" & loBidPrice.ToString & "," & liBidVolume & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsSpreadBids) Then
					Trace.WriteLine(String.Format("{0} - SpreadBids {1}", psSpreadMarketID, lsSpreadBids), msMarketDataEditorTracer)
				End If


				' Offers:
				Dim liMinOfferRows As Integer = 11
				' Offers follow the same steps as bids, using each leg's Offers list and its own
				' minimum row count.
				For Each loLeg As Message In plLegs
					Dim loLegDepth As MsgMarketDepthD = DirectCast(GetSupportedMessage(loLeg), MsgMarketDepthD)
					liMinOfferRows = Math.Min(loLegDepth.GetDepth().Offers.Count, liMinOfferRows)
				Next
				Dim lsSpreadOffers As String = Nothing
				For liDepthRow As Integer = 0 To liMinOfferRows - 1
					Dim loOfferPrice As Price = Price.Zero
					Dim liOfferVolume As Integer = -1
					Dim liLeg As Integer = -1
					For Each loLeg As Message In plLegs
						liLeg += 1
						Dim llLegOffers As List(Of MsgMarketDepthD.DepthLine) = DirectCast(GetSupportedMessage(loLeg), MsgMarketDepthD).GetDepth().Offers
						If llLegOffers IsNot Nothing AndAlso liDepthRow < llLegOffers.Count Then
							Dim liRatio As Integer = 1
							If (plLegQuantityRatios IsNot Nothing) AndAlso (liLeg < plLegQuantityRatios.Count) Then
								liRatio = plLegQuantityRatios(liLeg)
								If (plLegPriceMultipliers IsNot Nothing) AndAlso (liLeg < plLegPriceMultipliers.Count) Then
									liRatio = Convert.ToInt32(liRatio * plLegPriceMultipliers(liLeg))
								End If
							End If
							loOfferPrice = loOfferPrice + (llLegOffers(liDepthRow).Price * plLegSides(liLeg) * liRatio)
							Dim liQtyRatio As Integer = 1
							If (plLegQuantityRatios IsNot Nothing) AndAlso (liLeg < plLegQuantityRatios.Count) Then
								liQtyRatio = plLegQuantityRatios(liLeg)
							End If
							liOfferVolume = Math.Max(Convert.ToInt32(CDbl(llLegOffers(liDepthRow).Volume) / CDbl(liQtyRatio)), liOfferVolume)

						End If

					Next
					lsSpreadOffers = lsSpreadOffers & "(" & loOfferPrice.ToString & "," & liOfferVolume & ") "
				Next
				If Not String.IsNullOrWhiteSpace(lsSpreadOffers) Then
					Trace.WriteLine(String.Format("{0} - SpreadOffers {1}", psSpreadMarketID, lsSpreadOffers), msMarketDataEditorTracer)
				End If

			Else
				Return False
			End If
			Return True
		Catch ex As Exception
			Trace.WriteLine(String.Format("{0} - Exception: {1}", msMarketDataEditorTracer, ex.ToString), Category.gcsWarningCategory)
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Writes the text alone under the tracer category; blank or Nothing labels produce no output.
    ''' </summary>
    Public Sub Label(ByVal psLabel As String)
        If Not String.IsNullOrWhiteSpace(psLabel) Then
            Trace.WriteLine(String.Format("{0}", pslabel), msMarketDataEditorTracer)
        End If
    End Sub

    ''' <summary>
    ''' Writes the label twice, once under the tracer category and once under the caller's category.
    ''' The caller's category may be Nothing.
    ''' </summary>
    Public Sub Label(ByVal psLabel As String, ByVal psCategory As String)
        If Not String.IsNullOrWhiteSpace(psLabel) Then
            Trace.WriteLine(String.Format("{0}", psLabel), msMarketDataEditorTracer)
			Trace.WriteLine(String.Format("{0}", psLabel), psCategory)
        End If
    End Sub

	''' <summary>
	''' Writes the current call stack to Trace and returns it as text. Each frame becomes "Stack
	''' Frame (n): File [..] Method [..] Line [..]". The first frame written also gets thread
	''' details and is raised as a warning-level trace event. Frames in the returned text are
	''' separated by CRLF.
	''' </summary>
	Public Function StackTrace(Optional ByVal piStackLocation As Integer = 1, Optional ByVal psMarketDataEditorTracer As String = Nothing) As String
		' Stack Location = 1 is this function, so we will use the first way before that for our trace:
		Dim loStackTrace As StackTrace = New StackTrace(True)

		' Frame 0 is this method, so the default of 1 starts at its caller. A requested location
		' is used only when it is greater than 1 and less than FrameCount - 1. With 6 frames,
		' location 3 gives frames 3 to 5, while location 5 falls back to 1.
		Dim liStartFrame As Integer = 1
		If piStackLocation > 1 AndAlso piStackLocation < loStackTrace.FrameCount - 1 Then
			liStartFrame = piStackLocation
		End If
		Dim lsStackTrace As StringBuilder = New StringBuilder
		For liStackFrame As Integer = liStartFrame To loStackTrace.FrameCount - 1
			Dim loStackFrame As StackFrame = loStackTrace.GetFrame(liStackFrame)

			Dim lsFileName As String = ""
			' The file name and line number appear only when debug symbols were available to
			' StackTrace(True). Otherwise they come back as Nothing or 0, and those parts of the
			' text are omitted.
			If loStackFrame.GetFileName() <> Nothing Then
				lsFileName = "File [" & loStackFrame.GetFileName() & "] "
			End If
			Dim lsLineInfo As String = ""
			If loStackFrame.GetFileLineNumber() <> 0 Then
				lsLineInfo = " Line [" & loStackFrame.GetFileLineNumber().ToString & "]"
			End If

			Dim lsFrameText As String = "Stack Frame (" & liStackFrame.ToString & "): " & lsFileName _
											& "Method [" & loStackFrame.GetMethod().ToString & "] " _
											& lsLineInfo
			lsStackTrace.Append(lsFrameText)

			' Thread ID and name are added only to the starting frame, since all frames come from
			' the same thread.
			If liStackFrame = liStartFrame Then
				' Add thread info:
				Dim lsThreadInfo As String = " Thread [" & Thread.CurrentThread.ManagedThreadId.ToString & " (" & Thread.CurrentThread.Name & ")]"
				lsStackTrace.Append(lsThreadInfo)
				' The warning text is paired with the caller's tracer string when one is given,
				' otherwise with the instance tracer when it differs from its default, otherwise
				' with nothing.
				If psMarketDataEditorTracer <> Nothing Then
					Trace.TraceWarning(lsFrameText & lsThreadInfo, psMarketDataEditorTracer)
				ElseIf msMarketDataEditorTracer <> "MarketDataEditor" Then
					Trace.TraceWarning(lsFrameText & lsThreadInfo, msMarketDataEditorTracer)
				Else
					Trace.TraceWarning(lsFrameText & lsThreadInfo)
				End If
			End If
			' Category precedence for the per-frame lines: the caller's argument first, then the
			' instance tracer if it has been changed from "MarketDataEditor", otherwise no
			' category.
			If psMarketDataEditorTracer <> Nothing Then
				Trace.WriteLine(lsFrameText, psMarketDataEditorTracer)
			ElseIf msMarketDataEditorTracer <> "MarketDataEditor" Then
				Trace.WriteLine(lsFrameText, msMarketDataEditorTracer)
			Else
				Trace.WriteLine(lsFrameText)
			End If
			' The separator is added between frames only, so the returned text has no trailing
			' line break.
			If liStackFrame <> loStackTrace.FrameCount - 1 Then
				lsStackTrace.Append(vbCrLf)
			End If
		Next

		Return lsStackTrace.ToString
	End Function

	''' <summary>
	''' Traces a non-blank label under the tracer category and, even when the label is blank,
	''' returns a new MsgNotification. Its text is the prefix plus the label, so prefix "[Feed] "
	''' with label "Gap" gives "[Feed] Gap". The ID arguments default to empty strings rather than
	''' Nothing.
	''' </summary>
	Public Function LabelWithNotification(ByVal psLabel As String, Optional ByVal psMarketID As String = "", Optional ByVal pbImportant As Boolean = False, Optional ByVal psExchangeID As String = "", Optional ByVal psUserID As String = "", Optional ByVal psFirmID As String = "") As MsgNotification
        If Not String.IsNullOrWhiteSpace(psLabel) Then
			Trace.WriteLine(String.Format("{0}", psLabel), msMarketDataEditorTracer)
        End If
        Dim loNtf As MsgNotification = New MsgNotification
        If Not String.IsNullOrWhiteSpace(msNotificationPrefix) Then
            loNtf.Text = msNotificationPrefix & psLabel
        Else
            loNtf.Text = psLabel
        End If
        loNtf.MarketID = psMarketID
        loNtf.UserID = psUserID
        loNtf.FirmID = psFirmID
        loNtf.ExchangeID = psExchangeID
        loNtf.Important = pbImportant
        Return loNtf
	End Function

	''' <summary>
	''' Parses the header fields at the start of a serialised packet and writes them as one
	''' comma-separated line of 28 values. The prefix is "label - Packet:" plus the optional second
	''' label. Nothing or empty bytes write nothing. Running past the end of the bytes throws inside
	''' the Try and is logged as a warning.
	''' </summary>
	Public Sub [Value](ByVal psEditLabel As String, ByVal psEditLabel1 As String, ByVal pRawbytes() As Byte)
		Dim lsTrace As String = Nothing
		If Not String.IsNullOrWhiteSpace(psEditLabel) Then
			lsTrace = psEditLabel.Trim & " - Packet:"
			If Not String.IsNullOrWhiteSpace(psEditLabel1) Then
				lsTrace = lsTrace & psEditLabel1
			End If
		End If
		Try
			If (pRawbytes IsNot Nothing) AndAlso (pRawbytes.Length > 0) Then
				' BinaryReader reads multi-byte integers little-endian, and the reads below must
				' follow the packet's field order exactly, since every field's offset depends on
				' all the reads before it.
				Dim loInStream As IO.MemoryStream = New IO.MemoryStream(pRawbytes)
				Dim lReader As IO.BinaryReader = New IO.BinaryReader(loInStream, Encoding.UTF8)
				'' Read Header
				Dim liVersion As Integer = lReader.ReadInt32
				Dim liType As Integer = lReader.ReadInt32
				' These two bytes set the widths of later time and tag values. Because ReadInt's
				' byte case subtracts 128, a stored byte of 132 yields 4, which is IntSize.Int.
				Dim lenSizeOfTime As IntSize = CType(ReadInt(lReader, IntSize.Byte), IntSize)
				Dim lenSizeOfTagValue As IntSize = CType(ReadInt(lReader, IntSize.Byte), IntSize)
				Dim liTagTime As Integer = ReadInt(lReader, IntSize.Byte)
				' Fixed-width fields are read regardless of the width bytes: 8 bytes, then 4, then
				' 8.
				Dim lTime As Int64 = lReader.ReadInt64
				Dim liProcessTime As Integer = lReader.ReadInt32
				Dim lSendTime As Int64 = lReader.ReadInt64
				Dim liConnectionIdent As Integer = ReadInt(lReader, IntSize.Byte)
				Dim liTagLength As Integer = ReadInt(lReader, IntSize.Byte)

				'' Read Body
				'' Message ID
				Dim liMessageID As Integer = lReader.ReadInt32
				'' Basic Tags
				Dim liBaseMessageID As Integer = liMessageID
				' FirmID and UserId use the tag-value width taken from the header, so their byte
				' count varies per packet.
				Dim liFirmID As Integer = ReadInt(lReader, lenSizeOfTagValue)
				Dim liUserId As Integer = ReadInt(lReader, lenSizeOfTagValue)
				Dim lbAdminMessage As Boolean = ReadBoolean(lReader)
				Dim liBaseSeqNum As Integer
				Dim liBaseRecoverySeqNum As Integer
				' For admin messages, the base sequence is messageID + (time-width value x type);
				' for example 1000 + 3 x 2 = 1006, and two more tag values follow. For other
				' messages no bytes are read, and the already-read ID, firm and user values are
				' reused.
				If lbAdminMessage Then
					liBaseSeqNum = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					liBaseRecoverySeqNum = ReadInt(lReader, lenSizeOfTagValue)
					liBaseMessageID = ReadInt(lReader, lenSizeOfTagValue)
				Else
					liBaseSeqNum = liBaseMessageID
					liBaseRecoverySeqNum = liFirmID
					liBaseMessageID = liUserId
				End If
				' The flag selects optional blocks: 1 reads the process pair, 2 the dead pair, 3
				' both, and any other value neither. The pairs are read only to advance the reader
				' and do not appear in the output.
				Dim liIsDead As Integer = ReadInt(lReader, IntSize.Byte)
				If liIsDead = 1 OrElse liIsDead = 3 Then
					Dim liProcessSeqNum As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liProcessRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
				End If
				If liIsDead = 2 OrElse liIsDead = 3 Then
					Dim liDeadSeqNum As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liDeadRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
				End If
				Dim lsSentenceTimes As String = Nothing
				' The four lists below share one layout: a byte count (offset by 128), then that
				' many time/recovery pairs, each rendered "[time,recovery]". A count of zero or
				' less skips the loop and leaves the string Nothing.
				Dim liCount As Integer = ReadInt(lReader, IntSize.Byte)
				For liSentenceTime As Integer = 0 To liCount - 1
					Dim liTime As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
					lsSentenceTimes = lsSentenceTimes & "[" & liTime.ToString & "," & liRecoverySeqNum.ToString & "]"
				Next
				Dim lsUserMessageSeqNumbers As String = Nothing
				Dim liUserMessageSeqNumbersCount As Integer = ReadInt(lReader, IntSize.Byte)
				For liUserMessageSeqNumber As Integer = 0 To liUserMessageSeqNumbersCount - 1
					Dim liTime As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
					lsUserMessageSeqNumbers = lsUserMessageSeqNumbers & "[" & liTime.ToString & "," & liRecoverySeqNum.ToString & "]"
				Next
				Dim lsFirmMessageSeqNumbers As String = Nothing
				Dim liFirmMessageSeqNumbersCount As Integer = ReadInt(lReader, IntSize.Byte)
				For liFirmMessageSeqNumber As Integer = 0 To liFirmMessageSeqNumbersCount - 1
					Dim liTime As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
					lsFirmMessageSeqNumbers = lsFirmMessageSeqNumbers & "[" & liTime.ToString & "," & liRecoverySeqNum.ToString & "]"
				Next
				Dim lsPacketSeqNumbers As String = Nothing
				Dim liPacketSeqNumbersCount As Integer = ReadInt(lReader, IntSize.Byte)
				For liPacketSeqNumber As Integer = 0 To liPacketSeqNumbersCount - 1
					Dim liTime As Integer = liMessageID + ReadInt(lReader, lenSizeOfTime) * liType
					Dim liRecoverySeqNum As Integer = ReadInt(lReader, lenSizeOfTagValue)
					lsPacketSeqNumbers = lsPacketSeqNumbers & "[" & liTime.ToString & "," & liRecoverySeqNum.ToString & "]"
				Next
				' The trailing flag, fragment number and side-way reference are read last. Only
				' the first two are included in the output.
				Dim lbTCPSequenced As Boolean = ReadBoolean(lReader)
				Dim liFragment As Integer = ReadInt(lReader, IntSize.Byte)
				Dim lsSideWayRef As String = ReadShortString(lReader)

				' Fields appear in read order, each list's count before its text, so consumers of
				' this line depend on the positions of all 28 values.
				Trace.WriteLine(String.Format("{0} - ({1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19},{20},{21},{22},{23},{24},{25},{26},{27},{28})" _
				, lsTrace, liVersion.ToString, liType.ToString, lenSizeOfTime.ToString, lenSizeOfTagValue.ToString, liTagTime.ToString, lTime.ToString, liProcessTime.ToString, lSendTime.ToString, liConnectionIdent.ToString, liTagLength.ToString, liMessageID.ToString, liFirmID.ToString, liUserId.ToString, lbAdminMessage.ToString, liBaseSeqNum.ToString, liBaseRecoverySeqNum.ToString, liBaseMessageID.ToString, liIsDead.ToString, liCount.ToString, lsSentenceTimes, liUserMessageSeqNumbersCount.ToString, lsUserMessageSeqNumbers, liFirmMessageSeqNumbersCount.ToString, lsFirmMessageSeqNumbers, liPacketSeqNumbersCount.ToString, lsPacketSeqNumbers, lbTCPSequenced.ToString, liFragment.ToString) _
				, msMarketDataEditorTracer)
			End If
		Catch ex As Exception
			' The packet prefix is kept in the warning so a failed parse can be matched to its
			' market and C/P label.
			Trace.WriteLine(String.Format("{0} - Exception: {1}", lsTrace, ex.ToString), Category.gcsWarningCategory)
		End Try
	End Sub

	''' <summary>
	''' A stored byte of 1 reads as False, and every other value, including 0, reads as True.
	''' </summary>
	Private Function ReadBoolean(ByVal poReader As IO.BinaryReader) As Boolean
		Return Convert.ToInt32(poReader.ReadByte) - 1 <> 0
	End Function

	''' <summary>
	''' The single-byte case subtracts 128, mapping 0 to 255 onto -128 to 127. The 8-byte case
	''' throws OverflowException for values outside the Int32 range, which Value's handler catches.
	''' </summary>
	Private Function ReadInt(ByVal poReader As IO.BinaryReader, ByVal penSize As IntSize) As Integer
		Select Case penSize
			Case IntSize.Byte
				Return Convert.ToInt32(poReader.ReadByte) - 128
			Case IntSize.Short
				Return Convert.ToInt32(poReader.ReadInt16)
			Case IntSize.Int
				Return Convert.ToInt32(poReader.ReadInt32)
			Case IntSize.Long
				Return Convert.ToInt32(poReader.ReadInt64)
			Case Else
				Return Convert.ToInt32(poReader.ReadInt32)
		End Select
	End Function

	''' <summary>
	''' The length byte is used unsigned (0 to 255) with no 128 offset, and the bytes are decoded as
	''' UTF-8. A length of 0 returns Nothing. If the stream is shorter than the length, ReadBytes
	''' returns fewer bytes and they are decoded as they are.
	''' </summary>
	Private Function ReadShortString(ByVal poReader As IO.BinaryReader) As String
		Dim liLength As Integer = Convert.ToInt32(poReader.ReadByte)
		If liLength > 0 Then
			Dim larBytes() As Byte = poReader.ReadBytes(liLength)
			Return Encoding.UTF8.GetString(larBytes)
		Else
			Return Nothing
		End If
	End Function
#End Region

	''' <summary>
	''' MarketDepth2 messages are wrapped in a new MsgMarketDepthD built from them, and any other
	''' type is returned unchanged. The callers' DirectCast therefore succeeds only for those two
	''' types. A Nothing message throws here, which only the spread overload reaches, inside its
	''' Try.
	''' </summary>
	<Obsolete("Not needed when all servers are running 4.7.15")>
	Private Function GetSupportedMessage(ByVal poMessage As Message) As Message
		Select Case poMessage.MessageType
			Case MessageType.MarketDepth2
				Return New MsgMarketDepthD(DirectCast(poMessage, MsgMarketDepth2))
			Case Else
				Return poMessage
		End Select
	End Function
End Class
