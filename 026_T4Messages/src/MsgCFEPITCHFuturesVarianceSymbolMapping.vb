Imports System.IO

<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(250, T4.Messages.MessageType.CFEPITCHFuturesVarianceSymbolMapping)>
Public Class MsgCFEPITCHFuturesVarianceSymbolMapping
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' The body is 4+4+6+12+8+2+2 = 38 bytes in declaration order. BuildMessageBytes and
    ''' ParseMessageBytes must stay in step.
    ''' </summary>
    Public TimeOffset As UInt32
    Public UnitTimestamp As UInt32

    ''' <summary>
    ''' 6 Characters. Same properties as Security Symbols where *, >, or < are invalid values. Note, the Feed Symbol is the same 
    ''' underlier as given in the Futures Instrument Definition message and in the Cross Product Summary message. 
    ''' </summary>
    ''' <remarks></remarks>
    Public FeedSymbol As String


    ''' <summary>
    ''' 12 Characters. Same properties as Security Symbols where *, >, or < are invalid values. This is the combined futures product and 
    ''' expiration code as used for variance data, e.g. “VAR/F18 ”in PITCH 4.5, or “/VAR1/F18” in PITCH 4.6
    ''' </summary>
    ''' <remarks></remarks>
    Public FuturesSymbol As String

    ''' <remarks>Accrued variance including time elapsed till the time of publishing this message.</remarks>
    Public AccruedDayVariance As Int64

    ''' <remarks>Number of final daily returns talking into account to calculate accrued variance and includes the number of days in previous session.</remarks>
    Public NumFinalReturns As UInt16

    ''' <remarks>Number of elapesed daily returns talking into account to calculate accrued variance. </remarks>
    Public NumElapsedReturns As UInt16


#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CFEPITCHFuturesVarianceSymbolMapping, T4.Messages.MessageCategory.Misc)
    End Sub


    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHFuturesVarianceSymbolMapping, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' Only the two symbols are defaulted. The numeric fields start at zero.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        FeedSymbol = ""
        FuturesSymbol = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHUInt32(TimeOffset, loStreamWriter)
        WritePITCHUInt32(UnitTimestamp, loStreamWriter)
        WritePITCHString(FeedSymbol, 6, loStreamWriter)
        ' FuturesSymbol gets a 12-character slot against 6 for FeedSymbol. Both widths must
        ' match the ones used in ParseMessageBytes.
        WritePITCHString(FuturesSymbol, 12, loStreamWriter)
        WritePITCHInt64(AccruedDayVariance, loStreamWriter)
        WritePITCHUInt16(NumFinalReturns, loStreamWriter)
        WritePITCHUInt16(NumElapsedReturns, loStreamWriter)
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        ' Any bytes after the first 38 are ignored.
        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(loStreamReader)
            UnitTimestamp = ReadPITCHUInt32(loStreamReader)
            FeedSymbol = ReadPITCHString(loStreamReader, 6)
            FuturesSymbol = ReadPITCHString(loStreamReader, 12)
            ' AccruedDayVariance is signed 64-bit and is stored as read, with no scaling here.
            AccruedDayVariance = ReadPITCHInt64(loStreamReader)
            NumFinalReturns = ReadPITCHUInt16(loStreamReader)
            NumElapsedReturns = ReadPITCHUInt16(loStreamReader)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oMessageNode, "UnitTimestamp", UnitTimestamp)
        XMLUtil.SaveAttribute(oMessageNode, "FeedSymbol", FeedSymbol)
        XMLUtil.SaveAttribute(oMessageNode, "FuturesSymbol", FuturesSymbol)
        XMLUtil.SaveAttribute(oMessageNode, "AccruedDayVariance", AccruedDayVariance)
        XMLUtil.SaveAttribute(oMessageNode, "NumFinalReturns", NumFinalReturns)
        XMLUtil.SaveAttribute(oMessageNode, "NumElapsedReturns", NumElapsedReturns)
        Return oMessageNode.OuterXml

    End Function

End Class
