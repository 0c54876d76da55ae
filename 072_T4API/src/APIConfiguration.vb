' Turns an XML configuration section into a settings object. The .NET configuration system calls
' the section handler, which passes the section node to the APIConfiguration constructor. That
' constructor reads the attributes and child elements once and exposes them through read-only
' properties. Parsing is tolerant: a missing or malformed value leaves a default in place instead
' of throwing. Brand is a separate holder whose name can only be set from inside the assembly, and
' setting it also marks it as loaded.
Imports T4.Connections

Public Class APIConfigurationSectionHandler
    Implements Configuration.IConfigurationSectionHandler

    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements Configuration.IConfigurationSectionHandler.Create
        ' The parent and configContext arguments are ignored, so this section is never merged with
        ' an inherited one.
        Return New APIConfiguration(section)
    End Function

End Class

Public Class APIConfiguration

    ''' <summary>
    ''' Both connection fields start as empty configurations, so their properties still return an
    ''' object when the matching child element is absent.
    ''' </summary>
    Private moConnections As New ConnectionSvrConfiguration
    Private moChartDataConnections As New ConnectionSvrConfiguration
    Private moNewVersion As IDictionary
    Private msURL As String
    Private mdServerDate As Date

    Friend Sub New(ByVal poNode As System.Xml.XmlNode)
        Try
            ' If the URL attribute is missing, the indexer returns Nothing and the .Value access
            ' throws. The empty Catch then leaves msURL as Nothing.
            msURL = poNode.Attributes("URL").Value
        Catch
        End Try

        Try
            ' UTCDate is read as three space-separated integers in year, month, day order, for
            ' example "2020 3 15". An absent attribute yields "", which fails in the conversion
            ' below.
            Dim lsUTCDate() As String = XMLUtil.GetAttribute(poNode, "UTCDate", "").Split(New Char() {" "c})
            Dim ldUTCDate = New Date(CInt(lsUTCDate(0)), CInt(lsUTCDate(1)), CInt(lsUTCDate(2)))
            ' The parsed date has Unspecified kind, which ToLocalTime treats as UTC before
            ' shifting it to the local zone, so the result can carry a non-midnight time.
            mdServerDate = ldUTCDate.ToLocalTime
        Catch ex As Exception
            ' Any parse failure falls back to the zero-tick date. This covers too few parts,
            ' non-numeric text and an out-of-range day.
            mdServerDate = New Date(0)
        End Try

        ' SingleTagSectionHandler turns an element's attributes into a dictionary of name/value
        ' pairs, which becomes the NewVersion data.
        Dim loSTH As System.Configuration.IConfigurationSectionHandler = New System.Configuration.SingleTagSectionHandler
        Dim loNode As System.Xml.XmlNode

        For Each loNode In poNode.ChildNodes
            If loNode.NodeType = Xml.XmlNodeType.Element Then
                ' Unrecognised elements are skipped. A repeated recognised element overwrites the
                ' earlier one, so the last occurrence wins.
                Select Case loNode.Name
                    Case "NewVersion"
                        moNewVersion = CType(loSTH.Create(Nothing, Nothing, loNode), IDictionary)
                    Case "Connections"
                        moConnections = New ConnectionSvrConfiguration(loNode)
                    Case "ChartDataConnections"
                        moChartDataConnections = New ConnectionSvrConfiguration(loNode)
                End Select
            End If
        Next
    End Sub

    Public ReadOnly Property NewVerion As IDictionary
        Get
            Return moNewVersion
        End Get
    End Property

    Public ReadOnly Property Connections As ConnectionSvrConfiguration
        Get
            Return moConnections
        End Get
    End Property

    Public ReadOnly Property ChartDataConnections As ConnectionSvrConfiguration
        Get
            Return moChartDataConnections
        End Get
    End Property

    Public ReadOnly Property URL As String
        Get
            Return msURL
        End Get
    End Property

    Public ReadOnly Property ServerDate As Date
        Get
            Return mdServerDate
        End Get
    End Property

End Class

Public Class Brand
    Private msBrandName As String
    Private mbLoaded As Boolean = False

    Public Sub New()

    End Sub

    Public ReadOnly Property Loaded As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public ReadOnly Property BrandName As String
        Get
            Return msBrandName
        End Get
    End Property

    ''' <summary>
    ''' This is the only place Loaded becomes True, and it does so even when the name passed is
    ''' Nothing.
    ''' </summary>
    Friend Sub SetBrandName(value As String)
        mbLoaded = True
        msBrandName = value
    End Sub
End Class
