' Builds a request to create a user-defined strategy from legs, sends it through MarketData and
' exposes the reply. Callers construct it, add legs with AddLeg, then call Send. RequestComplete
' fires at once if sending fails, or when ProcessCreateUDSResponse supplies the reply. Status,
' StatusDetail and MarketRef read from Response, which is an empty reply object until then, while
' ExchangeID, ContractID and ExpiryDate come from the first leg added.
Imports T4.Messages

Public Class CreateUDS

    ''' <summary>
    ''' One leg of the strategy; side and volume are checked on construction, while Price and Delta
    ''' stay optional and can be set afterwards.
    ''' </summary>
    Public Class Leg
        Public ReadOnly Market As Market
        Public ReadOnly BuySell As BuySell
        Public ReadOnly Volume As Integer

        Public Price As Decimal? = Nothing
        Public Delta As Decimal? = Nothing

        Public Sub New(poMarket As Market, penBuySell As BuySell, piVolume As Integer)
            If penBuySell = BuySell.Undefined Then Throw New Exception("BuySell cannot be Undefined")
            If piVolume <= 0 Then Throw New Exception("Volume must be positive")

            Market = poMarket
            BuySell = penBuySell
            Volume = piVolume
        End Sub
    End Class

    Private ReadOnly Data As MarketData
    Friend ReadOnly Details As New MsgCreateUDS

    Private mbSent As Boolean = False
    Friend Response As New MsgCreateUDSResponse

    Private ReadOnly OrderSource As OrderSource = T4.OrderSource.API

    Public Event RequestComplete(poStrategy As CreateUDS)

    Friend Sub New(poData As MarketData, penStrategyType As StrategyType, poAccount As Account)
        Data = poData
        Details.Details.StrategyType = penStrategyType
        Details.AccountID = poAccount.AccountID
    End Sub

    Public Sub Send()
        ' Only a successful send is remembered, so after a failure Send can be called again.
        If mbSent Then Exit Sub

        If Data.SendUDS(Me) Then
            mbSent = True
        Else
            ' A failure is reported through the same event as a reply, with StatusDetail set on
            ' the local Response.
            Response.StatusDetail = "Failed to send request"
            RaiseEvent RequestComplete(Me)
        End If
    End Sub

    Friend Sub ProcessCreateUDSResponse(poMessage As MsgCreateUDSResponse)
        Response = poMessage
        RaiseEvent RequestComplete(Me)
    End Sub

    Public Function AddLeg(poLeg As Leg) As String
        Dim oDetails = Details.Details

        ' Returns an error text rather than throwing; an empty string means the leg was added.
        If Not poLeg.Market.Exchange.UDS Then Return "This exchange does not support UDS"

        If oDetails.Legs.Count = 0 Then
            oDetails.ExchangeID = poLeg.Market.Exchange.ExchangeID
            oDetails.ContractID = poLeg.Market.Contract.ContractID
            oDetails.ExpiryDate = poLeg.Market.ExpiryDate
        Else
            ' Only the part before the first underscore is compared, so IDs such as A_X and A_Y
            ' count as the same exchange; the contract and expiry of later legs are not compared.
            Dim asNew() = oDetails.ExchangeID.Split("_"c)
            Dim asLeg() = poLeg.Market.Exchange.ExchangeID.Split("_"c)
            If asLeg.Length = 0 OrElse asNew.Length = 0 OrElse asLeg(0) <> asNew(0) Then
                Return "All legs must be for the same exchange"
            End If
        End If

        ' Each leg is indexed by the current leg count and its volume is multiplied by the BuySell
        ' value; a missing Delta becomes an empty string and a missing Price goes through
        ' Price.FromDecimalN as Nothing.
        oDetails.Legs.Add(oDetails.Legs.Count, poLeg.Market.MarketID, poLeg.BuySell * poLeg.Volume, "", If(poLeg.Delta.HasValue, CStr(poLeg.Delta.Value), ""), Price.FromDecimalN(poLeg.Price), 0)
        Return ""
    End Function

    Public ReadOnly Property RequestID As String
        Get
            Return Details.RequestID
        End Get
    End Property

    Public ReadOnly Property Status As UDSStatus
        Get
            Return Response.Status
        End Get
    End Property

    Public ReadOnly Property StatusDetail As String
        Get
            Return Response.StatusDetail
        End Get
    End Property

    Public ReadOnly Property MarketRef As String
        Get
            Return Response.MarketRef
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return Details.Details.ExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID As String
        Get
            Return Details.Details.ContractID
        End Get
    End Property

    Public ReadOnly Property ExpiryDate As Integer
        Get
            Return Details.Details.ExpiryDate
        End Get
    End Property
End Class
