' Message carrying a firm's contract series, each with expiries that hold an integer date, a data
' string, a user name, an update time and a deletion state. The binary layout has FirmID, the
' series count, then each series' IDs and expiries, then a version 2 trailer with each series'
' FirmID in the same series order. ParseMessageBytes reads in that order and reads the trailer
' only for version > 1. The trailer read sits inside a Try that discards any exception, so a short
' trailer leaves the remaining series FirmIDs unset instead of failing the whole parse.
Imports System.IO
Imports System.Xml

Public Class MsgFirmContractData
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    Public FirmID As String
    Public Series As List(Of SeriesItem)

    Public Class SeriesItem
        Public UniqueID As String
        Public ExchangeID As String
        Public ContractID As String
        ''' <summary>
        ''' Created inline so every new SeriesItem, including those built during parsing, can take
        ''' expiries at once.
        ''' </summary>
        Public Expiries As New List(Of ExpiryItem)
        ''' <summary>
        ''' Travels only in the version 2 trailer, separately from the series' other fields.
        ''' </summary>
        Public FirmID As String
        Public UserID As String
    End Class

    ''' <summary>
    ''' Nested type that is separate from the top-level ExpiryItem; inside this class the name
    ''' refers to this one, which has no UpdateType or UpdateUser.
    ''' </summary>
    Public Class ExpiryItem
        Public ExpiryDate As Integer
        Public Data As String
        Public UserName As String
        Public UpdateTime As DateTime
        Public Deleted As Deleted
    End Class

    Public Sub New()
        MyBase.New(MessageType.FirmContractData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FirmContractData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only Series is reset; FirmID stays as it was.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Series = New List(Of SeriesItem)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemory = New MemoryStream
        Dim loWriter As New BinaryWriter(loMemory, System.Text.Encoding.UTF8)

        WriteShortString(loWriter, FirmID)
        loWriter.Write(Series.Count)

        For Each loSeries In Series

            WriteShortString(loWriter, loSeries.UniqueID)
            WriteShortString(loWriter, loSeries.ExchangeID)
            WriteShortString(loWriter, loSeries.ContractID)

            loWriter.Write(loSeries.Expiries.Count)

            For Each loExpiry In loSeries.Expiries
                loWriter.Write(loExpiry.ExpiryDate)
                ' Written with BinaryWriter.Write(String) directly, with no empty default, so Data
                ' must not be Nothing here.
                loWriter.Write(loExpiry.Data)
                WriteShortString(loWriter, loExpiry.UserName)
                loWriter.Write(loExpiry.UpdateTime.Ticks)

                ' Deleted is sent as one byte code: the False member as -127, the True member as
                ' -128, and any other value as its own integer. ParseMessageBytes reverses this
                ' mapping.
                Select Case loExpiry.Deleted
                    Case T4.Deleted.False
                        WriteInt(loWriter, -127, IntSize.Byte)
                    Case T4.Deleted.True
                        WriteInt(loWriter, -128, IntSize.Byte)
                    Case Else
                        WriteInt(loWriter, CInt(loExpiry.Deleted), IntSize.Byte)
                End Select
            Next

        Next

        ' Version 2

        For Each loSeries In Series
            ' The version 2 trailer: one FirmID per series, so its order must match the Series
            ' order written above.
            WriteShortString(loWriter, loSeries.FirmID)
        Next

        Return loMemory.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemory = New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loMemory, System.Text.Encoding.UTF8)

        ' A new list each time, so parsing never appends to series from an earlier parse.
        Series = New List(Of SeriesItem)

        FirmID = ReadShortString(loReader)
        Dim lciCount = loReader.ReadInt32()

        For lciCounter = 0 To lciCount - 1

            Dim loNewSeries As New SeriesItem
            loNewSeries.UniqueID = ReadShortString(loReader)
            loNewSeries.ExchangeID = ReadShortString(loReader)
            loNewSeries.ContractID = ReadShortString(loReader)

            Dim lciExpCount = loReader.ReadInt32()

            ' A count of zero or less skips the loop and leaves the series with an empty Expiries
            ' list.
            For lciExpCounter = 0 To lciExpCount - 1
                Dim loNewExpiry As New ExpiryItem
                loNewExpiry.ExpiryDate = loReader.ReadInt32()
                loNewExpiry.Data = loReader.ReadString()
                loNewExpiry.UserName = ReadShortString(loReader)
                loNewExpiry.UpdateTime = New Date(loReader.ReadInt64())
                Dim lnDeleted = ReadInt(loReader, IntSize.Byte)

                Select Case lnDeleted
                    Case -127
                        loNewExpiry.Deleted = T4.Deleted.False
                    Case -128
                        loNewExpiry.Deleted = T4.Deleted.True
                    Case Else
                        ' Any code other than -127 or -128 is assigned straight to Deleted without
                        ' a range check.
                        loNewExpiry.Deleted = lnDeleted
                End Select

                loNewSeries.Expiries.Add(loNewExpiry)
            Next

            Series.Add(loNewSeries)

        Next

        ' The loop reuses lciCount, so trailer entries are matched to series by position.
        If MessageVersion > 1 Then
            Try
                For lciCounter = 0 To lciCount - 1
                    Series(lciCounter).FirmID = ReadShortString(loReader)
                Next
            Catch ex As Exception

            End Try
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New XmlDocument()

        Dim loBaseNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXMLDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "FirmID", FirmID)

        For Each loItem In Series
            Dim loNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Series", "")
            loBaseNode.AppendChild(loNode)

            XMLUtil.SaveAttribute(loNode, "UniqueID", loItem.UniqueID)
            XMLUtil.SaveAttribute(loNode, "ExchangeID", loItem.ExchangeID)
            XMLUtil.SaveAttribute(loNode, "ContractID", loItem.ContractID)
            XMLUtil.SaveAttribute(loNode, "FirmID", loItem.FirmID)

            For Each loExpiry In loItem.Expiries
                Dim loExpiryNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Expiry", "")
                loNode.AppendChild(loExpiryNode)

                XMLUtil.SaveAttribute(loExpiryNode, "ExpiryDate", loExpiry.ExpiryDate)
                XMLUtil.SaveAttribute(loExpiryNode, "Data", loExpiry.Data)
                XMLUtil.SaveAttribute(loExpiryNode, "Username", loExpiry.UserName)
                XMLUtil.SaveAttribute(loExpiryNode, "UpdateTime", loExpiry.UpdateTime)
                ' The XML shows the enum's integer value, not the -127/-128 byte codes used in the
                ' binary layout.
                XMLUtil.SaveAttribute(loExpiryNode, "Deleted", CInt(loExpiry.Deleted))
            Next

        Next

        Return loBaseNode.OuterXml
    End Function

End Class
