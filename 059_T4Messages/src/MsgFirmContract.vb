''' <summary>
''' Status of Contract Based Margin
''' </summary>
Public Class MsgFirmContract : Inherits Message

    ''' <summary>
    ''' Each version above 1 adds fields at the end; ParseMessageBytes tests MessageVersion against
    ''' 1 to 5 to decide which of them are present.
    ''' </summary>
    Const mciMessageVersion = 6                ' Current implimented message version

    ''' <summary>
    ''' Firm ID
    ''' </summary>
    Public FirmID As String

    ''' <summary>
    ''' Exchange ID
    ''' </summary>
    Public ExchangeID As String

    ''' <summary>
    ''' Contract Security ID
    ''' </summary>
    Public ContractID As String

    ''' <summary>
    ''' Enabled flag
    ''' </summary>
    Public Enabled As ThreeState

    ''' <summary>
    ''' Margin for a single contract
    ''' </summary>
    Public Margin As Double

    ''' <summary>
    ''' Margin for a single strategy contract
    ''' </summary>
    Public StrategyMargin As Double

    ''' <summary>
    ''' Customer Fees
    ''' </summary>
    Public CustomerFee As Double

    ''' <summary>
    ''' Member Fees
    ''' </summary>
    Public MemberFee As Double


    ''' <summary>
    ''' Block Expiring days 
    ''' </summary>
    Public BlockExpiring As Integer

    ''' <summary>
    ''' BlockExpiringCanOverride flag
    ''' </summary>
    Public BlockExpiringCanOverride As Boolean

    ''' <summary>
    ''' FixedMargin flag
    ''' </summary>
    Public FixedMargin As Boolean

    ''' <summary>
    ''' AutoLiquidate account details
    ''' </summary>
    Public AutoLiquidate As AutoLiquidateDetails

    Public Sub New()
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, _
                   pbData As Byte())
        ' Keeps the sender's version apart from the current one, so ParseMessageBytes can branch
        ' on the version that was actually sent.
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub


    ''' <summary>
    ''' Only strings, Enabled and AutoLiquidate are set here; ParseMessageBytes assigns each numeric
    ''' and Boolean field itself, for every version.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.FirmID = ""
        Me.ExchangeID = ""
        Me.ContractID = ""
        Me.Enabled = ThreeState.Default
        ' Gives AutoLiquidate a value before any field is assigned, so BuildMessageBytes and
        ' BuildMessageXML have an object to convert.
        Me.AutoLiquidate = New AutoLiquidateDetails
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter

        oStream = New IO.MemoryStream
        oWriter = New IO.BinaryWriter(oStream, Text.Encoding.UTF8)

        oWriter.Write(IfNull(Me.FirmID, ""))
        oWriter.Write(IfNull(Me.ExchangeID, ""))
        oWriter.Write(IfNull(Me.ContractID, ""))
        ' The enum travels as an Int32 and is cast back from ReadInt32 during parsing.
        oWriter.Write(Convert.ToInt32(Me.Enabled))
        oWriter.Write(Me.Margin)
        oWriter.Write(Me.StrategyMargin)
        oWriter.Write(Me.CustomerFee)
        oWriter.Write(Me.MemberFee)

        ' Written with IntSize.Short, and ParseMessageBytes reads it with the same size.
        WriteInt(oWriter, Me.BlockExpiring, IntSize.Short)

        WriteBoolean(oWriter, Me.BlockExpiringCanOverride)
        WriteBoolean(oWriter, Me.FixedMargin)

        ' The invariant text form of the details is read back with ReadString and FromInvariant,
        ' from version 6 on.
        oWriter.Write( AutoLiquidateDetails.ToInvariant( AutoLiquidate))

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As IO.MemoryStream
        Dim oReader As IO.BinaryReader

        oStream = New IO.MemoryStream(pbData)
        oReader = New IO.BinaryReader(oStream, Text.Encoding.UTF8)

        ' Only FirmID is upper-cased on read; ExchangeID and ContractID are kept exactly as sent.
        Me.FirmID = UCase(oReader.ReadString)
        Me.ExchangeID = oReader.ReadString
        Me.ContractID = oReader.ReadString
        Me.Enabled = CType(oReader.ReadInt32(), ThreeState)
        Me.Margin = oReader.ReadDouble
        Me.StrategyMargin = oReader.ReadDouble

        ' Version 3 payload: the fees and BlockExpiring are read; BlockExpiringCanOverride becomes
        ' True, FixedMargin False and AutoLiquidate a new instance.
        If MessageVersion > 1 Then
            Me.CustomerFee = oReader.ReadDouble
            Me.MemberFee = oReader.ReadDouble
        Else
            Me.CustomerFee = 0
            Me.MemberFee = 0
        End If

        If MessageVersion > 2 Then
            Me.BlockExpiring = ReadInt(oReader, IntSize.Short)
        Else
            Me.BlockExpiring = 0
        End If

        If MessageVersion > 3 Then
            Me.BlockExpiringCanOverride = ReadBoolean(oReader)
        Else
            Me.BlockExpiringCanOverride = True  ' default true since this is how it used to work before the change to add this field
        End If

        If MessageVersion > 4 Then
            Me.FixedMargin = ReadBoolean(oReader)
        Else
            Me.FixedMargin = False
        End If

        If MessageVersion > 5 Then
            Me.AutoLiquidate = CType(AutoLiquidateDetails.FromInvariant(oReader.ReadString()), AutoLiquidateDetails)
        Else
            Me.AutoLiquidate = New AutoLiquidateDetails
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oXML = New Xml.XmlDocument
        oNode = oXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", Me.ExchangeID)
        XMLUtil.SaveAttribute(oNode, "ContractID", Me.ContractID)

        XMLUtil.SaveAttribute(oNode, "Enabled", Me.Enabled.ToString)
        XMLUtil.SaveAttribute(oNode, "Margin", Me.Margin)
        XMLUtil.SaveAttribute(oNode, "StrategyMargin", Me.StrategyMargin)
        XMLUtil.SaveAttribute(oNode, "CustomerFee", Me.CustomerFee.ToString)
        XMLUtil.SaveAttribute(oNode, "MemberFee", Me.MemberFee.ToString)

        XMLUtil.SaveAttribute(oNode, "BlockExpiring", Me.BlockExpiring)
        XMLUtil.SaveAttribute(oNode, "BlockExpiringCanOverride", Me.BlockExpiringCanOverride)

        XMLUtil.SaveAttribute(oNode, "FixedMargin", Me.FixedMargin)

        ' CStr makes the attribute text the same invariant form that the binary layout carries.
        XMLUtil.SaveAttribute(oNode, "AutoLiquidate", CStr(AutoLiquidateDetails.ToInvariant(Me.AutoLiquidate)))

        Return oNode.OuterXml
    End Function

End Class
