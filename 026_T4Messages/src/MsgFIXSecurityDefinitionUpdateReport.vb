''' <summary>
''' Reuses MsgFIXSecurityDefinition unchanged, passing the FIXSecurityDefinitionUpdateReport message
''' type from both constructors.
''' </summary>
Public Class MsgFIXSecurityDefinitionUpdateReport
    Inherits MsgFIXSecurityDefinition


    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinitionUpdateReport)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXSecurityDefinitionUpdateReport, piMessageVersion, pbData)
    End Sub

End Class
