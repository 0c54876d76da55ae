Option Explicit On
Option Strict On

''' <summary>
''' A market identifier (MarketRef).
''' It can be a string market id or a market ident.
''' </summary>
Public MustInherit Class MsgMarketBase
    Inherits Message

#Region "constants"
#End Region

#Region " Declarations "
    ''' <summary>
    ''' MarketID (string marketdef id)
    ''' </summary>
    Public MarketID As String
    ''' <summary>
    ''' Market ident. When the marketdef id is used then Ident is set to 0 and MarketID contains the id.
    ''' </summary>
    Public MarketIdent As Int32
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Only reachable from a subclass, which supplies its own message type, category and version.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType,
                      ByVal penCategory As MessageCategory,
                      ByVal piMessageVersion As Short)
        MyBase.New(penType, penCategory, piMessageVersion)
    End Sub

    ''' <summary>
    ''' All arguments go to Message unchanged. The defaults here (parse, do not keep binary) apply
    ''' to every subclass that leaves them out.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType,
                      ByVal penCategory As MessageCategory,
                      ByVal piReadMessageVersion As Short,
                      ByVal piLatestMessageVersion As Short,
                      ByVal pbData() As Byte,
                      Optional ByVal pbParse As Boolean = True,
                      Optional ByVal pbKeepBinary As Boolean = False)
        MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
    End Sub

#End Region

#Region " Property Data Storage "

#End Region

#Region " Message Data Handling "

#End Region

End Class
