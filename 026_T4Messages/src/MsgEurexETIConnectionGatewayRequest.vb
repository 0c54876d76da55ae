' Defines the request and response messages of a gateway connection exchange, converting each
' between fields and a fixed binary layout chosen by MessageVersion. The request carries a session
' ID, an application version ID and a password. The response carries primary and secondary gateway
' IDs and sub-IDs, gateway statuses and two mode bytes. In both classes, BuildMessageBytes and
' ParseMessageBytes must use the same field order for each version group. BuildMessageXML gives a
' trace form in which the password is masked.
Imports T4.Core
Imports System.IO
Imports System.Xml
Imports T4.Utils
Imports System.Text

''' <summary>
''' Socket connection gateway request
''' </summary>
<System.CLSCompliantAttribute(False)>
Public Class MsgEurexETIConnectionGatewayRequest
    Inherits MsgEurexETIBase

#Region "Message Data Fields"
    ''' <summary>
    ''' Nullable, and Nothing until assigned or parsed; each layout carries it as its first field
    ''' after the header.
    ''' </summary>
    Public PartyIDSessionID As UInt32?
    Public DefaultCstmApplVerID As String
    Public Password As String
#End Region ' Message Data Fields

#Region "Constructors"

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIConnectionGatewayRequest, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Contructor called by message parser
    ''' </summary>
    ''' <param name="piMessageVersion"></param>
    ''' <param name="pbData"></param>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        ' The version and raw bytes go to the base; the byte conversion methods below branch on
        ' MessageVersion to pick a layout.
        MyBase.New(MessageType.EurexETIConnectionGatewayRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Init Functions"

    ''' <summary>
    ''' Clears the request fields after the base fields. A field that the chosen layout does not
    ''' carry, such as DefaultCstmApplVerID in version 1, keeps this Nothing unless a caller sets
    ''' it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        PartyIDSessionID = Nothing
        DefaultCstmApplVerID = Nothing
        Password = Nothing
    End Sub

#End Region ' Init Functions

#Region "Byte Conversion"

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms, Encoding.UTF8)

        ' The header is written before the version switch, so an unlisted version produces header
        ' bytes only.
        Me.WriteRequestHeader(w)

        Select Case MessageVersion
            ' Version 1 has no application version ID, and its declared widths sum to 4 + 32 + 4 =
            ' 40.
            Case 1
                ETIWriteUInt32(w, PartyIDSessionID)
                ETIWriteTerminableString(w, Password, 32)
                ETIWritePad(w, 4)
            ' Declared widths sum to 4 + 30 + 32 + 6 = 72.
            Case 2, 25, 30, 40, 50
                ETIWriteUInt32(w, PartyIDSessionID)
                ETIWriteTerminableString(w, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(w, Password, 32)
                ETIWritePad(w, 6)
            ' These versions insert the 2-byte PartitionID from the base, and the pad shrinks from
            ' 6 to 4, so the declared widths still sum to 72.
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ETIWriteUInt32(w, PartyIDSessionID)
                ETIWriteUInt16(w, PartitionID)
                ETIWriteTerminableString(w, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(w, Password, 32)
                ETIWritePad(w, 4)
            Case Else
        End Select

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them. The header is read inside
    ''' each case, so an unlisted version reads nothing and leaves every field unchanged.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New MemoryStream(pbData)
        Dim r As New BinaryReader(ms, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.ReadRequestHeader(r)
                PartyIDSessionID = Me.ETIReadUInt32(r)
                Password = ETIReadTerminableString(r, 32)
                ETIReadPad(r, 4)
            Case 2, 25, 30, 40, 50
                Me.ReadRequestHeader(r)
                PartyIDSessionID = Me.ETIReadUInt32(r)
                DefaultCstmApplVerID = Me.ETIReadTerminableString(r, 30)
                Password = ETIReadTerminableString(r, 32)
                ETIReadPad(r, 6)
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                Me.ReadRequestHeader(r)
                PartyIDSessionID = Me.ETIReadUInt32(r)
                ' PartitionID is taken from the wire only for this version group; for older
                ' versions the base value is left as it was.
                Me.PartitionID = Me.ETIReadUInt16(r)
                DefaultCstmApplVerID = Me.ETIReadTerminableString(r, 30)
                Password = ETIReadTerminableString(r, 32)
                ETIReadPad(r, 4)
            Case Else
        End Select
    End Sub

#End Region ' Byte Conversion
#Region "XML Conversion"

    ''' <summary>
    ''' Emits every field whatever the version, so fields a version does not carry appear with
    ''' whatever value they hold, such as Nothing.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim elemMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(elemMessage)

        Me.TraceRequestHeader(elemMessage)

        XMLUtil.SaveAttribute(elemMessage, "PartyIDSessionID", Me.PartyIDSessionID)
        XMLUtil.SaveAttribute(elemMessage, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(elemMessage, "DefaultCstmApplVerID", Me.DefaultCstmApplVerID)
        ' Only a fixed mask string reaches the trace, never the password itself; a Nothing
        ' password stays Nothing, so the trace still shows whether one was set.
        XMLUtil.SaveAttribute(elemMessage, "Password", If(Me.Password Is Nothing, Nothing, "********"))

        Return elemMessage.OuterXml
    End Function

#End Region ' Xml Conversion

    ''' <summary>
    ''' Marks this message as one that takes part in message sequence numbering.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Socket connection gateway response
''' </summary>
<System.CLSCompliantAttribute(False)>
Public Class MsgEurexETIConnectionGatewayResponse
    Inherits MsgEurexETIBase

#Region "Message Data Fields"
    ''' <summary>
    ''' All nullable. GatewayStatus and SecondaryGatewayStatus exist on the wire only for version 60
    ''' and later.
    ''' </summary>
    Public GatewayID As UInt32?
    Public GatewaySubID As UInt32?
    Public SecondaryGatewayID As UInt32?
    Public SecondaryGatewaySubID As UInt32?
    Public GatewayStatus As Byte?
    Public SecondaryGatewayStatus As Byte?
    Public SessionMode As Byte?
    Public TradSesMode As Byte?

#End Region ' Message Data Fields

#Region "Constructors"

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIConnectionGatewayResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Contructor called by message parser
    ''' </summary>
    ''' <param name="piMessageVersion"></param>
    ''' <param name="pbData"></param>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIConnectionGatewayResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Init Functions"

    ''' <summary>
    ''' Resets every response field, so for versions before 60 the two status fields stay Nothing
    ''' unless set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        GatewayID = Nothing
        GatewaySubID = Nothing
        SecondaryGatewayID = Nothing
        SecondaryGatewaySubID = Nothing
        GatewayStatus = Nothing
        SecondaryGatewayStatus = Nothing
        SessionMode = Nothing
        TradSesMode = Nothing
    End Sub

#End Region ' Init Functions

#Region "Byte Conversion"

    ''' <summary>
    ''' Unlike the request, the header is written inside each case, so an unlisted version returns
    ''' an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim w = New BinaryWriter(ms, Encoding.UTF8)

        Select Case MessageVersion
            ' Versions 1 and the 2–50 group share the same layout: four 4-byte IDs, two 1-byte
            ' modes and 6 pad bytes, declared widths 16 + 2 + 6 = 24.
            Case 1
                WriteResponseHeader(w)

                ETIWriteUInt32(w, GatewayID)
                ETIWriteUInt32(w, GatewaySubID)
                ETIWriteUInt32(w, SecondaryGatewayID)
                ETIWriteUInt32(w, SecondaryGatewaySubID)
                ETIWriteUInt8(w, SessionMode)
                ETIWriteUInt8(w, TradSesMode)

                ETIWritePad(w, 6)
            Case 2, 25, 30, 40, 50
                WriteResponseHeader(w)

                ETIWriteUInt32(w, GatewayID)
                ETIWriteUInt32(w, GatewaySubID)
                ETIWriteUInt32(w, SecondaryGatewayID)
                ETIWriteUInt32(w, SecondaryGatewaySubID)
                ETIWriteUInt8(w, SessionMode)
                ETIWriteUInt8(w, TradSesMode)

                ETIWritePad(w, 6)
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(w)

                ETIWriteUInt32(w, GatewayID)
                ETIWriteUInt32(w, GatewaySubID)
                ETIWriteUInt32(w, SecondaryGatewayID)
                ETIWriteUInt32(w, SecondaryGatewaySubID)
                ' The two status bytes come before the mode bytes, and the pad drops from 6 to 4,
                ' keeping the total at 16 + 4 + 4 = 24.
                ETIWriteUInt8(w, GatewayStatus)
                ETIWriteUInt8(w, SecondaryGatewayStatus)
                ETIWriteUInt8(w, SessionMode)
                ETIWriteUInt8(w, TradSesMode)

                ETIWritePad(w, 4)
            Case Else
        End Select

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reads in the same order as BuildMessageBytes. Moving the status bytes in one method without
    ''' the other would swap them with SessionMode and TradSesMode.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New MemoryStream(pbData)
        Dim r As New BinaryReader(ms, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.ReadResponseHeader(r)

                GatewayID = ETIReadUInt32(r)
                GatewaySubID = ETIReadUInt32(r)
                SecondaryGatewayID = ETIReadUInt32(r)
                SecondaryGatewaySubID = ETIReadUInt32(r)
                SessionMode = ETIReadUInt8(r)
                TradSesMode = ETIReadUInt8(r)

                ETIReadPad(r, 6)
            Case 2, 25, 30, 40, 50
                Me.ReadResponseHeader(r)

                GatewayID = ETIReadUInt32(r)
                GatewaySubID = ETIReadUInt32(r)
                SecondaryGatewayID = ETIReadUInt32(r)
                SecondaryGatewaySubID = ETIReadUInt32(r)
                SessionMode = ETIReadUInt8(r)
                TradSesMode = ETIReadUInt8(r)

                ETIReadPad(r, 6)
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                Me.ReadResponseHeader(r)

                GatewayID = ETIReadUInt32(r)
                GatewaySubID = ETIReadUInt32(r)
                SecondaryGatewayID = ETIReadUInt32(r)
                SecondaryGatewaySubID = ETIReadUInt32(r)
                ' Present only in this version group; older layouts leave both status fields
                ' untouched.
                GatewayStatus = ETIReadUInt8(r)
                SecondaryGatewayStatus = ETIReadUInt8(r)
                SessionMode = ETIReadUInt8(r)
                TradSesMode = ETIReadUInt8(r)

                ETIReadPad(r, 4)
            Case Else
        End Select
    End Sub

#End Region ' Byte Conversion
#Region "XML Conversion"

    ''' <summary>
    ''' Writes all eight fields regardless of version, next to the response header trace.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim elemMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(elemMessage)

        Me.TraceResponseHeader(elemMessage)

        XMLUtil.SaveAttribute(elemMessage, "GatewayID", GatewayID)
        XMLUtil.SaveAttribute(elemMessage, "GatewaySubID", GatewaySubID)
        XMLUtil.SaveAttribute(elemMessage, "SecondaryGatewayID", SecondaryGatewayID)
        XMLUtil.SaveAttribute(elemMessage, "SecondaryGatewaySubID", SecondaryGatewaySubID)
        XMLUtil.SaveAttribute(elemMessage, "GatewayStatus", GatewayStatus)
        XMLUtil.SaveAttribute(elemMessage, "SecondaryGatewayStatus", SecondaryGatewayStatus)
        XMLUtil.SaveAttribute(elemMessage, "SessionMode", SessionMode)
        XMLUtil.SaveAttribute(elemMessage, "TradSesMode", TradSesMode)

        Return elemMessage.OuterXml
    End Function

#End Region ' Xml Conversion

    ''' <summary>
    ''' Response messages also take part in message sequence numbering.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
