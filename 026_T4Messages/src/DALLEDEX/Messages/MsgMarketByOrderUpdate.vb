' Encodes a batch of incremental changes to a market-by-order book, each one an add-or-update,
' delete or clear, along with a time, mode and sequence number. Each Update is first written as
' its type, and that type decides which fields follow. Delete carries only OrderID, Clear carries
' nothing more, and every other type carries the full order record. ParseMessageBytes must branch
' in the same way, or the stream falls out of step. The shared factory methods build correctly
' populated Updates, and the XML output follows the same per-type field selection.
Imports T4.Messages
Imports System.IO
Imports System.Text


Namespace Global.T4.Messages
Public Class MsgMarketByOrderUpdate
    Inherits MsgMarketBase


#Region " Message Data "

    Private Const mciMessageVersion As Int16 = 2

    Public Time As DateTime
    Public Mode As MarketMode
    ''' <summary>
    ''' Written after the update list. ParseMessageBytes reads it only from version 2, so it is 0
    ''' for version-1 messages.
    ''' </summary>
    Public Sequence As ULong
    Public Updates As List(Of Update)

    ''' <summary>
    ''' A single book change. Which fields matter depends on UpdateType, and only those fields are
    ''' serialised.
    ''' </summary>
    Public Class Update

        Public UpdateType As UpdateType
        Public OrderID As UInt64
        Public BidOffer As BidOffer
        Public Price As Price
        Public Volume As Int32
        Public Priority As UInt64

        ''' <summary>
        ''' Builds a full order record. Its fields match those of MsgMarketByOrderSnapshot.Order,
        ''' which can be constructed from, or refreshed by, this update.
        ''' </summary>
        Public Shared Function AddOrUpdate(ByVal piOrderID As UInt64,
                                           ByVal penBidOffer As BidOffer,
                                           ByVal poPrice As Price,
                                           ByVal piVolume As Int32,
                                           ByVal piPriority As UInt64) As Update

            Dim loTemp As New Update
            With loTemp
                .UpdateType = UpdateType.AddOrUpdate
                .OrderID = piOrderID
                .BidOffer = penBidOffer
                .Price = poPrice
                .Volume = piVolume
                .Priority = piPriority
            End With
            Return loTemp

        End Function

        ''' <summary>
        ''' Sets only the ID. The other fields keep their defaults and are never written for a
        ''' delete.
        ''' </summary>
        Public Shared Function Delete(ByVal piOrderID As UInt64) As Update
            Dim loTemp As New Update
            With loTemp
                .UpdateType = UpdateType.Delete
                .OrderID = piOrderID
            End With
            Return loTemp
        End Function

        ''' <summary>
        ''' Carries no order ID at all, so it applies to the whole book rather than to one order.
        ''' </summary>
        Public Shared Function Clear() As Update
            Dim loTemp As New Update
            With loTemp
                .UpdateType = UpdateType.Clear
            End With
            Return loTemp
        End Function

    End Class

    Public Enum UpdateType
        AddOrUpdate = 0
        [Delete] = 1
        Clear = 2
    End Enum

#End Region

#Region " Initialisation "

    Public Sub New()
        MyBase.New(MessageType.MarketByOrderUpdate, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.MarketByOrderUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()

        Updates = New List(Of Update)

    End Sub

#End Region

#Region " Message Parsing "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

        Write7BitInt(loWriter, MarketIdent)
        If MarketIdent = 0 Then WriteShortString(loWriter, MarketID)

        Write7BitDatetime(loWriter, Time)
        Write7BitInt(loWriter, Mode)
        Write7BitInt(loWriter, Updates.Count)
        For Each loUpdate As Update In Updates
            ' The type goes first because the reader needs it to know how many fields follow.
            Write7BitInt(loWriter, loUpdate.UpdateType)
            Select Case loUpdate.UpdateType
                Case UpdateType.Delete
                    Write7BitULong(loWriter, loUpdate.OrderID)
                Case UpdateType.Clear

                ' Any UpdateType other than Delete or Clear, AddOrUpdate included, takes the full
                ' five-field form. A reader must therefore treat an unrecognised type value the
                ' same way.
                Case Else
                    Write7BitULong(loWriter, loUpdate.OrderID)
                    Write7BitInt(loWriter, loUpdate.BidOffer)
                    Write7BitPrice(loWriter, loUpdate.Price)
                    Write7BitInt(loWriter, loUpdate.Volume)
                    Write7BitULong(loWriter, loUpdate.Priority)
            End Select
        Next

        ' Appended after all updates, so version-1 readers never reach it.
        Write7BitULong(loWriter, Sequence)

        Return loStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

        MarketIdent = Read7BitInt(loReader)
        If MarketIdent = 0 Then MarketID = ReadShortString(loReader)

        Time = Read7BitDatetime(loReader)
        Mode = Read7BitInt(loReader)

        Updates = New List(Of Update)
        ' The update count is read once as the loop bound. A count of 0 gives a bound of -1, and
        ' no updates are read.
        For loCount As Int32 = 0 To Read7BitInt(loReader) - 1
            Dim loUpdate As New Update
            loUpdate.UpdateType = CType(Read7BitInt(loReader), UpdateType)
            Select Case loUpdate.UpdateType
                Case UpdateType.Delete
                    loUpdate.OrderID = Read7BitULong(loReader)
                Case UpdateType.Clear

                Case Else
                    loUpdate.OrderID = Read7BitULong(loReader)
                    loUpdate.BidOffer = Read7BitInt(loReader)
                    loUpdate.Price = Read7BitPrice(loReader)
                    loUpdate.Volume = Read7BitInt(loReader)
                    loUpdate.Priority = Read7BitULong(loReader)
            End Select
            Updates.Add(loUpdate)
        Next

        ' For messages below version 2, Sequence keeps its default of 0.
        If MessageVersion >= 2 Then
            Sequence = Read7BitULong(loReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
        XMLUtil.SaveAttribute(loRoot, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(loRoot, "Sequence", Sequence.ToString)

        For Each loUpdate In Updates
            Dim loNode As Xml.XmlNode = loRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Update", "")
            loRoot.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "UpdateType", loUpdate.UpdateType.ToString)
            ' Mirrors the byte layout, so the XML shows only the fields that the update type
            ' actually carries.
            Select Case loUpdate.UpdateType
                Case UpdateType.Delete
                    XMLUtil.SaveAttribute(loNode, "OrderID", loUpdate.OrderID)

                Case UpdateType.Clear

                Case Else
                    XMLUtil.SaveAttribute(loNode, "OrderID", loUpdate.OrderID)
                    XMLUtil.SaveAttribute(loNode, "BidOffer", loUpdate.BidOffer.ToString)
                    XMLUtil.SaveAttribute(loNode, "Price", loUpdate.Price)
                    XMLUtil.SaveAttribute(loNode, "Volume", loUpdate.Volume)
                    XMLUtil.SaveAttribute(loNode, "Priority", loUpdate.Priority)
            End Select

        Next

        Return loRoot.OuterXml

    End Function

#End Region
End Class
End Namespace
