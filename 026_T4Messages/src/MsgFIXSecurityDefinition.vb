' Holds one security-definition message as public string fields plus a FIXSymbol, all reset to
' empty values by InitMessageData. Every constructor forwards to MsgFIXBase with the Depth
' category. The public constructors fix the message type to FIXSecurityDefinition, while the
' protected ones let a derived class pass its own type. The byte-array constructors also hand a
' message version and raw data to the base, so any decoding of that data happens there. Callers
' read and set the fields directly, with no validation or conversion in this class.
Partial Public Class MsgFIXSecurityDefinition
    Inherits MsgFIXBase


    Public SecurityReqID As String
    Public SecurityResponseID As String
    Public SecurityRequestType As String
    Public SecurityResponseType As String
    Public ProductGroupCode As String
    Public TradingCollarVariationType As String
    Public TradingCollarVariation As String
    Public SpreadType As String
    Public NoRpts As String
    Public ListSeqNo As String
    Public NoRelatdSym As String
    ''' <summary>
    ''' Symbol is the only field that is an object rather than a string; InitMessageData gives it a
    ''' fresh instance so it is not left as Nothing.
    ''' </summary>
    Public Symbol As FIXSymbol
    Public LastUpdateTime As String
    Public ReturnCode As String
    Public RejectReasonCode As String
    Public NumberOfSecurities As String
    Public SecurityStatus As String
    Public PrevAdjustedOpenInterest As String
    Public PrevUnadjustedOpenInterest As String
    Public PriorSettlPrice As String
    Public PriceDelta As String
    Public RiskSensitivityFactor As String
    Public PrevSettlPx As String
    Public PrevClosePx As String
    Public TransactTime As String
    Public ManualOrderIndicator As String
    Public Memo As String
    Public AutoQuoteRequest As String
    Public SupportedOrderTypes As String
    Public ClientMessageSendingTime As String
    Public OEGINFromMember As String
    Public OEGOUTToME As String
    Public BookINTime As String
    Public BookOUTTime As String
    Public OEGINFromME As String
    Public ErrorCode As String
    Public ExDestination As String
    Public MatchType As String
    Public Text As String

    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinition, T4.Messages.MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Lets a derived message class reuse this field layout under a different message type, while
    ''' the category stays Depth.
    ''' </summary>
    Protected Sub New(ByVal penMsgType As MessageType)
        MyBase.New(penMsgType, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
                   ByVal pbData As Byte())
        MyBase.New(MessageType.FIXSecurityDefinition, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Like the protected constructor above, but also passes the version and raw bytes to the base.
    ''' </summary>
    Protected Sub New(ByVal penMsgType As MessageType, _
                      ByVal piMessageVersion As Short, _
                      ByVal pbData As Byte())
        MyBase.New(penMsgType, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Base fields are reset first, then every field of this class is set to an empty string.
        BaseInitMessageData()
        SecurityReqID = ""
        SecurityResponseID = ""
        SecurityRequestType = ""
        SecurityResponseType = ""
        ProductGroupCode = ""
        TradingCollarVariationType = ""
        TradingCollarVariation = ""
        SpreadType = ""
        NoRpts = ""
        ListSeqNo = ""
        NoRelatdSym = ""
        LastUpdateTime = ""
        ' A new FIXSymbol is created on every reset, so a symbol object obtained earlier no longer
        ' belongs to this message.
        Symbol = New FIXSymbol
        ReturnCode = ""
        RejectReasonCode = ""
        NumberOfSecurities = ""
        SecurityStatus = ""
        PrevAdjustedOpenInterest = ""
        PrevUnadjustedOpenInterest = ""
        PriorSettlPrice = ""
        PriceDelta = ""
        RiskSensitivityFactor = ""
        PrevSettlPx = ""
        PrevClosePx = ""
        TransactTime = ""
        ManualOrderIndicator = ""
        Memo = ""
        AutoQuoteRequest = ""
        SupportedOrderTypes = ""
        ClientMessageSendingTime = ""
        OEGINFromMember = ""
        OEGOUTToME = ""
        BookINTime = ""
        BookOUTTime = ""
        OEGINFromME = ""
        ErrorCode = ""
        ExDestination = ""
        MatchType = ""
        Text = ""
    End Sub

End Class
