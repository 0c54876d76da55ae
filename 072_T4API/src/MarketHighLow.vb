' Wraps a high/low/open price message and exposes each price as a nullable decimal.
Imports T4.Messages

Public Class MarketHighLow
    Private ReadOnly moMsg As MsgMarketHighLowD

    Friend Sub New(poMessage As MsgMarketHighLowD)
        moMsg = poMessage
    End Sub

    Public ReadOnly Property HighPrice As Decimal?
        Get
            Dim oVal As Price? = moMsg.HighPrice
            ' A missing Price stays Nothing instead of becoming zero; the low and open prices use
            ' the same conversion.
            Return If(oVal Is Nothing, CType(Nothing, Decimal?), CDec(oVal.Value))
        End Get
    End Property

    Public ReadOnly Property LowPrice As Decimal?
        Get
            Dim oVal As Price? = moMsg.LowPrice
            Return If(oVal Is Nothing, CType(Nothing, Decimal?), CDec(oVal.Value))
        End Get
    End Property

    Public ReadOnly Property OpenPrice As Decimal?
        Get
            Dim oVal As Price? = moMsg.OpenPrice
            Return If(oVal Is Nothing, CType(Nothing, Decimal?), CDec(oVal.Value))
        End Get
    End Property

End Class
