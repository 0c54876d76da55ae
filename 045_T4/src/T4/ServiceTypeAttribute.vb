Namespace T4

    ''' <summary>
    ''' A custom <see cref="Attribute"/> used to distinguish between services that
    ''' use similar security definitions and T4 Strategy designations.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field,
      Inherited:=False, AllowMultiple:=False)>
    Public NotInheritable Class ServiceTypeAttribute
        Inherits Attribute

#Region "Private Declarations"
        ''' <summary>
        ''' The attribute is allowed once per field and is not inherited, so each field carries at
        ''' most one service type and designation pair. Both values are fixed at construction and
        ''' are read-only afterwards.
        ''' </summary>
        Private ReadOnly _value As ServiceType
        Private ReadOnly _designation As String
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Creates a new <see cref="ServiceTypeAttribute"/> instance.
        ''' </summary>
        Public Sub New(ByVal serviceType As ServiceType, ByVal designation As String)
            _value = serviceType
            _designation = designation
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Gets the service type.
        ''' </summary>
        Public ReadOnly Property ServiceType() As ServiceType
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' Gets the T4 designation for the service type.
        ''' </summary>
        Public ReadOnly Property Designation() As String
            Get
                Return _designation
            End Get
        End Property

#End Region

    End Class

End Namespace
