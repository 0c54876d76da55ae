''' <summary>
''' Base class for WebTrader messages.
''' </summary>
Public Class WTMessage
   Inherits Message

   ' Delimiters & terminators

   Public Const m_sDeliminator As String = "©"
   Public Const m_sListDeliminator As String = ":"
   ''' <summary>
   ''' Each record ends with CRLF. Field values are appended without escaping, so no value may
   ''' contain this or the © delimiter, or every later field shifts.
   ''' </summary>
   Public Const m_sTerminator As String = vbCrLf
   Public Const m_sBlockTerminator As String = ";"

   ''' <summary>
   ''' Latest version of the base WebTrader message; each subclass declares its own.
   ''' </summary>
   Private Const mciMessageVersion As Integer = 3

   Public Sub New(ByVal peMessageType As MessageType,
                  ByVal piMessageVersion As Short)

      MyBase.New(peMessageType,
                 Messages.MessageCategory.Misc,
                 piMessageVersion)
   End Sub

   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New()

      MyBase.New(MessageType.WebTraderMessage,
                 Messages.MessageCategory.Misc,
                 mciMessageVersion)

   End Sub


   ''' <summary>
   ''' piMessageVersion is the version the bytes were written in; this class's version 3 goes in
   ''' as the latest version understood.
   ''' </summary>
   Public Sub New(ByVal peMessageType As MessageType,
                  ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())

      MyBase.New(peMessageType,
                 Messages.MessageCategory.Misc,
                 piMessageVersion,
                 mciMessageVersion,
                 pbData,
                 True,   'TCP/IP message formed, thus include first message field
                 True)

   End Sub

   ''' <summary>
   ''' Constuctor.
   ''' </summary>
   ''' <param name="pbData">Message data - from socket.</param>
   ''' <remarks>Creates message and calls virtual method ParseMessageBytes()
   ''' to parse the message.</remarks>
   Public Sub New(ByVal penMsgType As MessageType,
                  ByVal penCatagory As MessageCategory,
                  ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())

      ' Unlike the other byte constructors, the caller's version is passed as both the read and
      ' the latest version.
      MyBase.New(penMsgType,
                 penCatagory,
                 piMessageVersion,
                 piMessageVersion,
                 pbData,
                 True,
                 True)

   End Sub

   ''' <summary>
   ''' Derived messages built from bytes come through here with wire and latest versions passed
   ''' separately, and are filed under the Order category rather than Misc.
   ''' </summary>
   Protected Sub New(ByVal penType As MessageType,
                     ByVal piReadMessageVersion As Short,
                     ByVal piLatestMessageVersion As Short,
                     ByVal pbData As Byte())

      MyBase.New(penType,
                 MessageCategory.Order,
                 piReadMessageVersion,
                 piLatestMessageVersion,
                 pbData,
                 True,    'TCP/IP message formed, thus include first message field
                 False)

   End Sub

End Class 'WTMessage
