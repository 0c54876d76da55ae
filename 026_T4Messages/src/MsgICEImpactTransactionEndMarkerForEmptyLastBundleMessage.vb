' Carries a single trade transaction id as a depth-category T4 message. The encoded body is that
' one long value, and the XML form is one root element holding it as an attribute.
' ParseMessageBytes resets the field before reading.
Imports System.IO


Public Class MsgICEImpactTransactionEndMarkerForEmptyLastBundleMessage
        Inherits T4.Messages.MsgICEImpactMessageBase

        Public TradeTransactionID As Long

        
        Public Sub New()
            MyBase.New(MessageType.ICEImpactTransactionEndMarkerForEmptyLastBundleMessage,MessageCategory.Depth)
        End Sub
           
         
        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.ICEImpactTransactionEndMarkerForEmptyLastBundleMessage,MessageCategory.Depth, piMessageVersion, pbData)
        End Sub
         

        Protected Overrides Sub InitMessageData()
            BaseInitMessageData ()
            TradeTransactionID =0
        End Sub


        ''' <summary>
        '''    Build the binary message using the data in the t4 message
        ''' </summary>
        ''' <returns></returns>
        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim loMem As MemoryStream
            Dim loWriter As BinaryWriter

            loMem = New MemoryStream()
            loWriter = New BinaryWriter(loMem)

                ' This one value is the whole body; ParseMessageBytes reads it back with
                ' ReadICELongValue, so the encoder and reader formats must match.
                EncodeLongValue(TradeTransactionID, loWriter)
    
                Return loMem.ToArray
        End Function


        ''' <summary>
        '''      Given the actual message data binary, parse it into the message properties
        ''' </summary>
        ''' <param name="pbData"></param>
        Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
            InitMessageData ()
             Using loReader = new BinaryReader(New MemoryStream(pbData))

                        ' Only the first long is read; any bytes after it are ignored.
                        TradeTransactionID = ReadICELongValue ( loReader )

                          
             End Using
        End Sub

        ''' <summary>
        '''      Build the XML document which represents this message content
        ''' </summary>
        Protected Overrides Function BuildMessageXML() As String
            Dim loDoc As Xml.XmlDocument
            Dim loRoot As Xml.XmlNode

            loDoc = New xml.xmlDocument
            ' The element name is the MessageType enum member's name.
            loRoot = loDoc.CreateNode(xml.xmlNodeType.Element, Me.Messagetype.ToString, "")
            loDoc.AppendChild ( loRoot )

                XMLUtil.SaveAttribute(loRoot, "TradeTransactionID", TradeTransactionID)
    
            Return loRoot.OuterXml
        End Function
    End Class
