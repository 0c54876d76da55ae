Option Explicit On
Imports System.Reflection

Public Class LMESource

    Private Shared moLMESourceMessageTypeMap As New Dictionary(Of Integer, MessageType) 'ie. 10 -> MessageType.ListExtensions
    Private Shared moMessageTypeMap As New Dictionary(Of MessageType, Integer) 'ie. MessageType.ListExtensions -> 10

    Public Shared Function GetMessageTypeFromLMESourceMessageTypeCode(ByVal piTypeCode As Integer) As MessageType?
        ' The initial value is never returned. An unknown code yields Nothing.
        Dim menMessageType As MessageType = MessageType.Heartbeat
        If moLMESourceMessageTypeMap.TryGetValue(piTypeCode, menMessageType) Then
            Return menMessageType
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetLMESourceMessageTypeCodeFromMessageType(ByVal penMessageType As MessageType) As Integer
        ' -1 means the message type has no LMESource code.
        Dim liTypeCode As Integer = -1
        If moMessageTypeMap.TryGetValue(penMessageType, liTypeCode) Then
            Return liTypeCode
        Else
            Return -1
        End If
    End Function

    Shared Sub New()
        ' Only classes in this same assembly are scanned, once, before either map is first
        ' used. MsgLMESource itself is skipped because IsSubclassOf excludes the class itself.
        Dim loTypes As Type() = System.Reflection.Assembly.GetExecutingAssembly.GetTypes()
        For Each loType In loTypes
            If (loType.IsSubclassOf(GetType(MsgLMESource))) Then
                ' The attribute is declared with Inherited:=False, so a subclass of an
                ' attributed class gets no mapping of its own unless it carries the attribute
                ' itself.
                Dim oAttribute = loType.GetCustomAttribute(Of LMESourceMessageTypeAttribute)()
                If (oAttribute IsNot Nothing) Then
                    ' Both maps are checked before either is written, so a clash in either
                    ' direction leaves both untouched and they stay exact inverses. The first
                    ' class found keeps the mapping and later ones are only traced.
                    If (moLMESourceMessageTypeMap.ContainsKey(oAttribute.LMESourceMessageType)) Then
                        Tracing.ErrorTrace("LMESource message type {0} mapped to both {1} and {2}", oAttribute.LMESourceMessageType, moLMESourceMessageTypeMap(oAttribute.LMESourceMessageType), oAttribute.MessageType)
                    ElseIf (moMessageTypeMap.ContainsKey(oAttribute.MessageType)) Then
                        Tracing.ErrorTrace("Message type {0} mapped to both LMESource message types {1} and {2}", oAttribute.MessageType, moMessageTypeMap(oAttribute.MessageType), oAttribute.LMESourceMessageType)
                    Else
                        moLMESourceMessageTypeMap.Add(oAttribute.LMESourceMessageType, oAttribute.MessageType)
                        moMessageTypeMap.Add(oAttribute.MessageType, oAttribute.LMESourceMessageType)
                    End If
                End If
            End If
        Next
    End Sub

    '''' <summary>
    '''' The LMESource classes are the small messages.
    '''' The variable length data classes are the large messages.
    '''' A client will not process any messages larger than the UypeCodeLength until the first 4 byts are received.
    '''' At that point, if the message is a large message, the client will expect that the remaining bytes are available to be recieved.
    '''' Therefore, when we send a big message, we must actually send a small message.  we therefore need to generate a small message that is followed by the large message
    '''' Also, we still need to use the MessageType in the code.
    '''' We need mappings between the MessageType in the code and the LME Source MessageTypeCodes
    '''' </summary>
    '''' <remarks></remarks>

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
    Public Class LMESourceMessageTypeAttribute
        Inherits System.Attribute

        Public ReadOnly Property LMESourceMessageType As Integer

        Public ReadOnly Property MessageType As MessageType

        ' This is a positional argument
        Public Sub New(ByVal piLMESourceMessageType As Integer, ByVal penMessageType As MessageType)
            _LMESourceMessageType = piLMESourceMessageType
            _MessageType = penMessageType
        End Sub


    End Class

End Class
