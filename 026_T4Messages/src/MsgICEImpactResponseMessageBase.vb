' Shared base for response messages, holding the request sequence ID, request market type and
' market count that subclasses read and write. As a MustInherit class it is used only through
' subclasses such as the product-definition response.
Imports T4.Serialization


Public MustInherit Class MsgICEImpactResponseMessageBase
  Inherits MsgICEImpactMessageBase

#Region " Class Data "
  Public RequestSeqID As Int32
  Public RequestMarketType As Int16
  Public NumOfMarkets As Int32
#End Region


#Region " Constructors "
  Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
    MyBase.New(penMsgType, penCatagory)
  End Sub
  Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

    MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)

  End Sub
#End Region

#Region " Initialization "
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    RequestSeqID = -1
  End Sub
#End Region

End Class
