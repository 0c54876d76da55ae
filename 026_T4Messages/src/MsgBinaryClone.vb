Option Explicit On
Option Strict On


''' <summary>
''' A clone of original binary message that was received.
''' </summary>
''' <remarks></remarks>
Public Class MsgBinaryClone
    Inherits Message

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="penType">Message Type</param>
    ''' <param name="penCategory">Message Category</param>
    ''' <param name="piMessageVersion">Message version</param>
    ''' <param name="pbData">Message data</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal penType As MessageType, _
                   ByVal penCategory As MessageCategory, _
                   ByVal piMessageVersion As Short, _
                   ByVal pbData() As Byte)

        ' Passes the received version in both version positions, whereas Onyx messages pass
        ' their fixed version 2 as the second.
        MyBase.New(penType, penCategory, piMessageVersion, piMessageVersion, pbData, False, True)

    End Sub

End Class
