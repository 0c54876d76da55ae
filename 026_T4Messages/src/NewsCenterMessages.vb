' Defines three news messages: a list of category names, an empty completion marker, and an
' economic indicator release holding a list of Indicator values. The category list and indicator
' messages are at version 2, and in each case version 2 appended fields at the end of the body: a
' reserved string for categories, and ID2 and SourceID for indicators. Both parsers read those
' trailing fields only when MessageVersion is above 1, so version 1 bodies still parse. Optional
' indicator numbers are written as a boolean flag, followed by the double only when the flag is
' set.
Imports System.IO

Public Class MsgNewsCategoryList
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    Public Categories As List(Of String)

    Public Sub New()
        MyBase.New(MessageType.NewsCategoryList, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.NewsCategoryList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' An empty list lets a fresh message build a body with a count of 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Categories = New List(Of String)
    End Sub

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        'Write Message content

        writer.Write(Categories.Count)
        ' Nothing entries are written as empty strings, so after a round trip they come back as ""
        ' rather than Nothing.
        For Each member As String In Categories
            WriteShortString(writer, IfNull(member, ""))
        Next

        ' This reserved string is always written, so every body built here follows the version 2
        ' layout.
        WriteShortString(writer, "") 'extra reserved space for future use

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)

        Dim os As String
        Dim idx As Integer

        Categories = New List(Of String)

        ' The count is an Int32 with no range check; a count of zero or less reads no categories.
        Dim c As Integer = reader.ReadInt32
        For idx = 0 To c - 1
            os = ReadShortString(reader)
            Categories.Add(os)
        Next

        ' The reserved string is read only to move past it, and its value is discarded.
        If MessageVersion > 1 Then
            Dim reserved As String = ReadShortString(reader)
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)
        XMLUtil.SaveAttribute(root, "Count", Categories.Count.ToString)

        For Each cat As String In Categories
            Dim child As System.Xml.XmlNode
            child = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            XMLUtil.SaveAttribute(child, "Category", cat)
            root.AppendChild(child)
        Next

        Return root.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Carries no data: the body is zero bytes, parsing reads nothing, and the XML form is a bare
''' element.
''' </summary>
Public Class MsgNewsComplete
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.NewsComplete, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.NewsComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        Return root.OuterXml
    End Function

#End Region

End Class

Public Class MsgNewsIndicator
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    ''' <summary>
    ''' Written after the indicator list; version 1 bodies do not contain it, so parsing sets it to
    ''' "0".
    ''' </summary>
    Public ID2 As String
    Public Name As String
    Public Country As String
    Public ScheduledRelease As Date
    Public ActualRelease As Date
    Public Deleted As Boolean
    Public SourceID As String

    ''' <summary>
    ''' Each of the three numbers has a Has flag, and the number is meaningful only when its flag is
    ''' True.
    ''' </summary>
    Public Class Indicator
        Public ReadOnly ID As String
        Public ReadOnly Description As String

        Public Previous As Double
        Public HasPrevious As Boolean = False

        Public Consensus As Double
        Public HasConsensus As Boolean = False

        Public Actual As Double
        Public HasActual As Boolean = False

        Public Sub New(ByVal psID As String, ByVal psDescription As String)
            ID = psID
            Description = psDescription
        End Sub

        ''' <summary>
        ''' Each string is parsed with Double.TryParse using the current culture. For example, "1.5"
        ''' gives 1.5 with the flag True, while "abc" fails and leaves 0 with the flag False. A
        ''' string that parses to infinity or NaN is reset to 0, and its flag stays False.
        ''' </summary>
        Friend Sub New(ByVal psID As String, ByVal psDescription As String, ByVal psPrevious As String, ByVal psConsensus As String, ByVal psActual As String)
            ID = psID
            Description = psDescription

            If Double.TryParse(psConsensus, Consensus) Then
                If Double.IsInfinity(Consensus) OrElse Double.IsNaN(Consensus) Then
                    Consensus = 0
                Else
                    HasConsensus = True
                End If
            End If

            If Double.TryParse(psPrevious, Previous) Then
                If Double.IsInfinity(Previous) OrElse Double.IsNaN(Previous) Then
                    Previous = 0
                Else
                    HasPrevious = True
                End If
            End If

            If Double.TryParse(psActual, Actual) Then
                If Double.IsInfinity(Actual) OrElse Double.IsNaN(Actual) Then
                    Actual = 0
                Else
                    HasActual = True
                End If
            End If
        End Sub
    End Class

    Public Indicators As List(Of Indicator)

    Public Sub New()
        MyBase.New(MessageType.NewsIndicator, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.NewsIndicator, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Release dates start at zero ticks; the string fields are not given defaults here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Indicators = New List(Of Indicator)
        ScheduledRelease = New Date(0)
        ActualRelease = New Date(0)
    End Sub

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        'Write Message content

        'there used to be an id field which is not used anymore. set it to 0 and dont include it
        writer.Write(0) 'id

        WriteShortString(writer, IfNull(Name, ""))
        WriteShortString(writer, IfNull(Country, ""))
        ' Only the ticks are stored, so the parser rebuilds these dates with Unspecified kind.
        writer.Write(ScheduledRelease.Ticks)
        writer.Write(ActualRelease.Ticks)
        WriteBoolean(writer, Deleted)

        ' The count takes a single byte, so this format can hold at most 255 indicators.
        WriteInt(writer, Indicators.Count, IntSize.Byte)
        For Each member As Indicator In Indicators
            WriteShortString(writer, IfNull(member.ID, ""))
            WriteShortString(writer, IfNull(member.Description, ""))
            WriteBoolean(writer, member.HasPrevious)
            ' A value is written only when its flag is set, so an absent value costs just the
            ' flag.
            If member.HasPrevious Then writer.Write(member.Previous)
            WriteBoolean(writer, member.HasConsensus)
            If member.HasConsensus Then writer.Write(member.Consensus)
            WriteBoolean(writer, member.HasActual)
            If member.HasActual Then writer.Write(member.Actual)
        Next

        ' These two fields sit at the very end of the body, which is why the parser reads them
        ' only for version 2 and above.
        WriteShortString(writer, ID2)
        WriteShortString(writer, SourceID)

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' A new list is created so that parsing into an existing instance replaces the indicators
        ' instead of adding to them.
        Indicators = New List(Of Indicator)

        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)
        Dim msID As String
        Dim msDescription As String
        Dim mbExists As Boolean
        Dim ii As Integer
        Dim iCount As Integer

        reader.ReadInt32()    'there used to be an id field which is not used anymore. set it to 0 and dont include it.
        Name = ReadShortString(reader)
        Country = ReadShortString(reader)

        ScheduledRelease = New Date(reader.ReadInt64)
        ActualRelease = New Date(reader.ReadInt64)
        Deleted = ReadBoolean(reader)

        iCount = ReadInt(reader, IntSize.Byte)

        For ii = 0 To iCount - 1
            msID = ReadShortString(reader)
            msDescription = ReadShortString(reader)
            ' The public constructor leaves every flag False, so a flag becomes True only when its
            ' presence marker is read below.
            Dim member As New Indicator(msID, msDescription)
            Indicators.Add(member)

            mbExists = ReadBoolean(reader)
            If mbExists Then
                member.HasPrevious = True
                member.Previous = reader.ReadDouble
            End If

            mbExists = ReadBoolean(reader)
            If mbExists Then
                member.HasConsensus = True
                member.Consensus = reader.ReadDouble
            End If

            mbExists = ReadBoolean(reader)
            If mbExists Then
                member.HasActual = True
                member.Actual = reader.ReadDouble
            End If
        Next

        If MessageVersion > 1 Then
            ID2 = ReadShortString(reader)
            SourceID = ReadShortString(reader)
        Else
            ID2 = "0"
            SourceID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "ID2", ID2)
        XMLUtil.SaveAttribute(root, "Name", Name)
        XMLUtil.SaveAttribute(root, "Country", Country)
        ' Dates and numbers in the XML are formatted with the current culture.
        XMLUtil.SaveAttribute(root, "ScheduledRelease", ScheduledRelease.ToString)
        XMLUtil.SaveAttribute(root, "ActualRelease", ActualRelease.ToString)
        XMLUtil.SaveAttribute(root, "Deleted", Deleted.ToString)

        XMLUtil.SaveAttribute(root, "Count", Indicators.Count.ToString)
        For Each member As Indicator In Indicators
            Dim child As System.Xml.XmlNode
            child = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "Indicator", "")
            XMLUtil.SaveAttribute(child, "ID", member.ID)
            XMLUtil.SaveAttribute(child, "Description", member.Description)
            XMLUtil.SaveAttribute(child, "HasPrevious", member.HasPrevious.ToString)
            ' The stored number is written even when its flag is False, in which case it is
            ' usually 0.
            XMLUtil.SaveAttribute(child, "Previous", member.Previous.ToString)
            XMLUtil.SaveAttribute(child, "HasConsensus", member.HasConsensus.ToString)
            XMLUtil.SaveAttribute(child, "Consensus", member.Consensus.ToString)
            XMLUtil.SaveAttribute(child, "HasActual", member.HasActual.ToString)
            XMLUtil.SaveAttribute(child, "Actual", member.Actual.ToString)
            root.AppendChild(child)
        Next
        XMLUtil.SaveAttribute(root, "SourceID", SourceID)
        Return root.OuterXml
    End Function

#End Region

#Region "Misc. Data Functions"
    ''' <summary>
    ''' Parses the string values through the Friend Indicator constructor. Any exception is traced
    ''' with all the inputs and then thrown again. This requires Indicators to be set, as
    ''' InitMessageData and ParseMessageBytes do.
    ''' </summary>
    Public Sub Add(ByVal psID As String, ByVal psDescription As String, ByVal psPrevious As String, ByVal psConsensus As String, ByVal psActual As String)
        Try
            Indicators.Add(New Indicator(psID, psDescription, psPrevious, psConsensus, psActual))

        Catch ex As Exception
            Trace.WriteLine(String.Format("MsgNewsIndicator::Add ID: [{0}], Description: [{1}], Previous: [{2}], Consensus: [{3}], Actual: [{4}], Error: {5}", psID, psDescription, psPrevious, psConsensus, psActual, ex.ToString), "Error")
            Throw
        End Try
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Indicator
        Get
            Return Indicators(index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Indicators.Count
        End Get
    End Property

    ''' <summary>
    ''' Exposing GetEnumerator lets For Each loop over the message itself, with each indicator
    ''' returned as Object.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Dim en As System.Collections.IEnumerator = Indicators.GetEnumerator
        Return en
    End Function

    ''' <summary>
    ''' Removing an item shifts every later indicator down by one index.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        Indicators.RemoveAt(index)
    End Sub

    Public Sub Clear()
        Indicators.Clear()
    End Sub
#End Region

End Class
