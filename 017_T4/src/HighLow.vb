' Exposes the high and low prices of one market by wrapping an RTD high/low message together with
' the server and market it belongs to. One constructor builds a placeholder around a fresh
' message, and the other wraps a received message, so each instance holds a fixed snapshot.
Imports T4.Messages

Friend Class HighLow
	Private mbEmptyHighLow As Boolean = True

	Private ReadOnly moRTDServer As RTD
	Private ReadOnly moMarket As Market
	Private ReadOnly moHighLow As MsgRTDMarketHighLow

	Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market)
		moRTDServer = poRTDServer
		moMarket = poMarket
		moHighLow = New MsgRTDMarketHighLow
		mbEmptyHighLow = True
	End Sub

	Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market, ByVal poMessage As MsgRTDMarketHighLow)
		'  we need to make a new HighLow class and pass that
           moRTDServer = poRTDServer
           moMarket = poMarket
           moHighLow = poMessage
           mbEmptyHighLow = False
       End Sub

	Public ReadOnly Property RTDServer() As RTD
		Get
			RTDServer = moRTDServer
		End Get
	End Property

	Public ReadOnly Property Market() As Market
		Get
			Market = moMarket
		End Get
	End Property

	''' <summary>
	''' Nullable, and read from the wrapped message on every call rather than cached.
	''' </summary>
	Public ReadOnly Property HighPrice() As Price?
		Get
			HighPrice = moHighLow.HighPrice
		End Get
	End Property

	Public ReadOnly Property LowPrice() As Price?
		Get
			LowPrice = moHighLow.LowPrice
		End Get
	End Property
End Class
