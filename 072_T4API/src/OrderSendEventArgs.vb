''' <summary>
''' Reports the result of sending an order: the order, the result code, a message, and an untyped
''' State value, all fixed at construction and exposed read-only.
''' </summary>
Public Class OrderSendEventArgs
    Inherits EventArgs

    Private moOrder As Order2
    Private menResult As T4.API.OrderResult
    Private msMsg As String
    Private mbState As Object

    Public ReadOnly Property Order As Order2
        Get
            Return moOrder
        End Get
    End Property

    Public ReadOnly Property Result As T4.API.OrderResult
        Get
            Return menResult
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return msMsg
        End Get
    End Property

    Public ReadOnly Property State As Object
        Get
            Return mbState
        End Get
    End Property

    ''' <summary>
    ''' No argument is validated; State may be any object, including Nothing.
    ''' </summary>
    Public Sub New(ByVal poOrder As Order2, ByVal penResult As T4.API.OrderResult, ByVal psMsg As String, ByVal pbState As Object)
        moOrder = poOrder
        menResult = penResult
        msMsg = psMsg
        mbState = pbState
    End Sub

End Class
