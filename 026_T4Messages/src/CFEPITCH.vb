' Builds a two-way lookup between integer CFE PITCH message codes and MessageType values, then
' answers lookups in each direction. The shared constructor runs before first use: it reflects
' over the types in the executing assembly, keeps subclasses of MsgCFEPITCH that carry
' PITCHMessageTypeAttribute, and records each attribute's code and type pair in both dictionaries.
Imports Microsoft.VisualBasic.Strings
Imports System.Reflection

Public Class CFEPITCH

#Region "PITCH Message Type"

   ''' <summary>
   ''' Maps a code to its MessageType. It is kept in step with moMessageTypeMap because each pair is
   ''' added to both maps or to neither.
   ''' </summary>
   Private Shared moPITCHMessageTypeMap As Dictionary(Of Integer, MessageType)
   Private Shared moMessageTypeMap As Dictionary(Of MessageType, Integer)

   Shared Sub New()
      moPITCHMessageTypeMap = New Dictionary(Of Integer, MessageType)
      moMessageTypeMap = New Dictionary(Of MessageType, Integer)

      Dim oTypes() As Type = System.Reflection.Assembly.GetExecutingAssembly.GetTypes
      Dim oType As Type
      For Each oType In oTypes
         ' IsSubclassOf matches indirect subclasses as well, but not MsgCFEPITCH itself.
         If oType.IsSubclassOf(GetType(MsgCFEPITCH)) = True Then
            Dim oAttribute As PITCHMessageTypeAttribute = oType.GetCustomAttribute(Of PITCHMessageTypeAttribute)()
            If oAttribute IsNot Nothing Then
               ' A clash on either key keeps the pair that was registered first and only traces
               ' the later one. Which class wins therefore depends on the order GetTypes returns,
               ' and that order is not guaranteed.
               If moPITCHMessageTypeMap.ContainsKey(oAttribute.PITCHMessageType) = True Then
                  Tracing.ErrorTrace("CFEPITCH message type {0} mapped to both {1} and {2}",
                                     oAttribute.PITCHMessageType,
                                     moPITCHMessageTypeMap(oAttribute.PITCHMessageType),
                                     oAttribute.MessageType)
               ElseIf moMessageTypeMap.ContainsKey(oAttribute.MessageType) = True Then
                  Tracing.ErrorTrace("Message type {0} mapped to both CFEPITCH message types {1} and {2}",
                                     oAttribute.MessageType,
                                     moMessageTypeMap(oAttribute.MessageType),
                                     oAttribute.PITCHMessageType)
               Else
                  moPITCHMessageTypeMap.Add(oAttribute.PITCHMessageType, oAttribute.MessageType)
                  moMessageTypeMap.Add(oAttribute.MessageType, oAttribute.PITCHMessageType)
               End If
            End If
         End If
      Next oType
   End Sub


   ''' <summary>
   ''' Inherited:=False stops a subclass from picking up its parent's code, so each message class
   ''' must declare its own attribute to be mapped.
   ''' </summary>
   <System.AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
   Public Class PITCHMessageTypeAttribute
      Inherits Attribute

      Private _PITCHMessageType As Integer
      Public ReadOnly Property PITCHMessageType As Integer
         Get
            Return _PITCHMessageType
         End Get
      End Property

      Private _MessageType As MessageType
      Public ReadOnly Property MessageType As MessageType
         Get
            Return _MessageType
         End Get
      End Property

      Public Sub New(piPITCHMessageType As Integer, penMessageType As MessageType)
         Me._PITCHMessageType = piPITCHMessageType
         Me._MessageType = penMessageType
      End Sub

   End Class

   ''' <summary>
   ''' An unregistered code yields Nothing, so callers must check HasValue before using the result.
   ''' </summary>
   Public Shared Function GetMessageTypeFromPITCHMessageTypeCode(piTypeCode As Integer) As MessageType?
      Dim nMsgType As MessageType = 0
      If moPITCHMessageTypeMap.TryGetValue(piTypeCode, nMsgType) Then
         Return nMsgType
      Else
         Return Nothing
      End If
   End Function

   Public Shared Function GetPITCHMessageTypeCodeFromMessageType(penMessageType As MessageType) As Integer
      ' -1 marks a MessageType that has no attributed class. TryGetValue overwrites iCode only on
      ' a hit.
      Dim iCode As Integer = -1
      If moMessageTypeMap.TryGetValue(penMessageType, iCode) Then
         Return iCode
      Else
         Return -1
      End If
   End Function

#End Region

End Class
