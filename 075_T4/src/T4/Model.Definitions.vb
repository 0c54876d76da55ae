Imports System.Collections.ObjectModel
Imports QuickProject
Imports QuickProject.Extensions
Namespace T4
    ''' <summary>
    ''' Takes arguments shaped like DeviceDefinition.Paths and MonikerPath and returns a map from
    ''' one StringEx to another.
    ''' </summary>
    Public Delegate Function GenerateResources(paths As CollectionEx(Of StringEx), monikerPath As StringEx) As Dictionary(Of StringEx, StringEx)
    Namespace DeviceDefinitions
        Public Class DeviceDefinitions
            Public Property Devices As ObservableCollection(Of DeviceDefinition)

        End Class

        Public Class AdaptorSlotDefinition

        End Class

        ''' <summary>
        ''' Specifies attributes of a Device (eg Flipper, blade)
        ''' DeviceDefinition templates can be parsed on startup of the application to populate the menus
        ''' </summary>
        Public Class DeviceDefinition
            Public Property Name As StringEx
            Public Property DeviceSubSystemName As StringEx
            Public Property Description As StringEx
            ''' <summary>
            ''' Basic model file name
            ''' </summary>
            Public Property ModelFileName As StringEx
            ''' <summary>
            ''' Starting path of directory structure to copy to satellite directory
            ''' </summary>
            Public Property MonikerPath As StringEx
            ''' <summary>
            ''' Paths to copy from the satellite to the master under the monikerbasepath directory structure
            ''' </summary>
            Public Property Paths As CollectionEx(Of StringEx)
            ''' <summary>
            ''' File name to call templates that specify changes to the device definition.
            ''' </summary>
            Public Property CustomizeWizardFileName As StringEx
            Public Property DefaultMirrorNamespace As StringEx

        End Class
    End Namespace

    Friend Class vatsFileTypeSupport
    End Class

    ''' <summary>
    ''' Each member's Description attribute holds its display text. The integer values are set
    ''' explicitly, so reordering members does not change them.
    ''' </summary>
    Public Enum WindowLinkInfoShareDirection As Integer
        ''' <summary>
        ''' Undefined is 0, so a field of this type that is never assigned reads as Undefined. Its
        ''' description is a single space.
        ''' </summary>
        <System.ComponentModel.Description(" ")> [Undefined] = 0
        <System.ComponentModel.Description("Send and Recieve")> [SendAndRecieve] = 1
        <System.ComponentModel.Description("Send")> [Send] = 2
        <System.ComponentModel.Description("Recieve")> [Recieve] = 3
    End Enum

End Namespace
