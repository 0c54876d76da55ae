' Carries a batch of news indicator records plus a source id, a snapshot flag and a report id.
' BuildMessageBytes writes the three header fields, a compact count and then every Indicator field
' in a fixed sequence. ParseMessageBytes replays that exact sequence into new Indicator objects,
' so both field lists must be edited in step. BuildMessageXML renders the header as attributes and
' each record as an Indicator child element. The nested Indicator class also offers a
' reflection-based comparison of two records.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' List of news indicator records
''' </summary>
Public Class MsgNewsIndicatorList
    Inherits Message

#Region "Message definition"

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.NewsIndicatorList, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.NewsIndicatorList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region

    ' structure contains one indicator record
    Public Class Indicator

        Public Sub New()
        End Sub

        ''' <summary>
        ''' String properties default to empty because BinaryWriter.Write rejects Nothing strings,
        ''' so a freshly created record can be serialized without setting every text field.
        ''' </summary>
        Public Property UID As String = ""
        Public Property ReportID As String = ""
        ''' <summary>
        ''' Serialized as raw Ticks, so only the instant survives a round trip; New Date(ticks)
        ''' brings it back with DateTimeKind Unspecified.
        ''' </summary>
        Public Property UpdateDateTime As Date
        Public Property Category As String = ""
        Public Property Country As String = ""
        Public Property Source As String = ""
        Public Property Frequency As String = ""
        Public Property Name As String = ""
        Public Property SortKey As String = ""
        Public Property Unit As String = ""
        Public Property Currency As String = ""
        Public Property DisplayLevelFlags As NewsIndicatorDisplayLevel
        Public Property DisplayFormatFlags As NewsIndicatorDisplayFormatHints
        Public Property Divisor As Integer?
        Public Property DisplayDecimals As Integer?
        Public Property Current As Decimal?
        Public Property Previous As Decimal?
        Public Property Revised As Decimal?
        Public Property Consensus As Decimal?
        Public Property PriorYear As Decimal?
        Public Property Projected As Decimal?
        Public Property DetailsJSON As String = ""
        ''' <summary>
        ''' Compares every public property of this record's runtime type with the same property on
        ''' other, reading both through reflection. A Nullable without a value boxes to Nothing, so
        ''' a value missing on only one side is a mismatch, while two missing values count as equal.
        ''' Non-null values use Equals: strings compare ordinally and case-sensitively, and Decimal
        ''' compares by numeric value, so Current 1.50 against 1.5 still matches.
        ''' </summary>
        Public Function IndicatorMatches(ByVal other As Indicator) As Boolean
            ' Is object equal ?
            For Each m As Reflection.PropertyInfo In Me.GetType.GetProperties()
                Dim v1 As Object = m.GetValue(Me)
                Dim v2 As Object = m.GetValue(other)
                ' Xor is True only when exactly one side is Nothing, for example Divisor Nothing
                ' against Divisor 10.
                If (v1 Is Nothing) Xor (v2 Is Nothing) Then Return False
                If (Not v1 Is Nothing) AndAlso (Not v2 Is Nothing) AndAlso (Not v1.Equals(v2)) Then Return False
            Next
            Return True
        End Function

    End Class

    Public SourceID As String
    Public IsSnapshot As Boolean
    Public ReportID As String
    Public Indicators As List(Of Indicator)

    Protected Overrides Sub InitMessageData()
        Me.SourceID = ""
        Me.ReportID = ""
        Me.Indicators = New List(Of Indicator)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        ' Header strings use BinaryWriter's length-prefixed UTF-8 format, so SourceID and ReportID
        ' must not be Nothing when building.
        writer.Write(Me.SourceID)
        writer.Write(Me.IsSnapshot)
        writer.Write(Me.ReportID)

        ' The record count goes through the 7-bit helper rather than a fixed 4-byte Int32, so the
        ' parser must read it back with Read7BitInt.
        Write7BitInt(writer, Me.Indicators.Count)
        For Each ind As Indicator In Me.Indicators
            writer.Write(ind.UID)
            writer.Write(ind.ReportID)
            ' Ticks go through the 7-bit long helper and are turned back into a Date with New
            ' Date(ticks) on parse.
            Write7BitLong(writer, ind.UpdateDateTime.Ticks)
            writer.Write(ind.Category)
            writer.Write(ind.Country)
            writer.Write(ind.Source)
            writer.Write(ind.Frequency)
            writer.Write(ind.Name)
            writer.Write(ind.SortKey)
            writer.Write(ind.Unit)
            writer.Write(ind.Currency)
            ' The flag enums travel as their integer values and are converted back when they are
            ' assigned to the enum properties on parse.
            Write7BitInt(writer, ind.DisplayLevelFlags)
            Write7BitInt(writer, ind.DisplayFormatFlags)
            Write7BitIntN(writer, ind.Divisor)
            Write7BitIntN(writer, ind.DisplayDecimals)
            Write7BitDecimalN(writer, ind.Current)
            Write7BitDecimalN(writer, ind.Previous)
            Write7BitDecimalN(writer, ind.Revised)
            Write7BitDecimalN(writer, ind.Consensus)
            Write7BitDecimalN(writer, ind.PriorYear)
            Write7BitDecimalN(writer, ind.Projected)
            writer.Write(ind.DetailsJSON)
        Next

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Recreated before reading, so a parse always yields exactly the records in this payload
        ' and never merges them with earlier ones.
        Me.Indicators = New List(Of Indicator)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        Me.SourceID = reader.ReadString()
        Me.IsSnapshot = reader.ReadBoolean()
        Me.ReportID = reader.ReadString()

        ' The loop bound is evaluated once; a count of 0 produces no iterations and leaves the
        ' list empty.
        For i As Integer = 0 To Read7BitInt(reader) - 1
            ' Object initializer members are evaluated in the order written, which keeps these
            ' reads aligned with the field order in BuildMessageBytes.
            Dim ind As New Indicator() With {
                .UID = reader.ReadString(),
                .ReportID = reader.ReadString(),
                .UpdateDateTime = New Date(Read7BitLong(reader)),
                .Category = reader.ReadString(),
                .Country = reader.ReadString(),
                .Source = reader.ReadString(),
                .Frequency = reader.ReadString(),
                .Name = reader.ReadString(),
                .SortKey = reader.ReadString(),
                .Unit = reader.ReadString(),
                .Currency = reader.ReadString(),
                .DisplayLevelFlags = Read7BitInt(reader),
                .DisplayFormatFlags = Read7BitInt(reader),
                .Divisor = Read7BitIntN(reader),
                .DisplayDecimals = Read7BitIntN(reader),
                .Current = Read7BitDecimalN(reader),
                .Previous = Read7BitDecimalN(reader),
                .Revised = Read7BitDecimalN(reader),
                .Consensus = Read7BitDecimalN(reader),
                .PriorYear = Read7BitDecimalN(reader),
                .Projected = Read7BitDecimalN(reader),
                .DetailsJSON = reader.ReadString()
            }
            Me.Indicators.Add(ind)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)
        XMLUtil.SaveAttribute(el, NameOf(SourceID), Me.SourceID)
        XMLUtil.SaveAttribute(el, NameOf(IsSnapshot), Me.IsSnapshot)
        XMLUtil.SaveAttribute(el, NameOf(ReportID), Me.ReportID)
        For Each ind As Indicator In Me.Indicators
            ' Each record becomes an Indicator child element; NameOf yields the class name, so
            ' renaming the class also renames the element.
            Dim elIndicator As XmlNode = doc.CreateNode(XmlNodeType.Element, NameOf(Indicator), "")
            el.AppendChild(elIndicator)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.UID), ind.UID)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.ReportID), ind.ReportID)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.UpdateDateTime), ind.UpdateDateTime)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Category), ind.Category)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Country), ind.Country)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Source), ind.Source)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Frequency), ind.Frequency)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Name), ind.Name)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.SortKey), ind.SortKey)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Unit), ind.Unit)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Currency), ind.Currency)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.DisplayLevelFlags), ind.DisplayLevelFlags)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.DisplayFormatFlags), ind.DisplayFormatFlags)
            ' Nullable values are handed to SaveAttribute as they are, so how an empty one appears
            ' in the XML is decided inside XMLUtil.
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Divisor), ind.Divisor)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.DisplayDecimals), ind.DisplayDecimals)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Current), ind.Current)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Previous), ind.Previous)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Revised), ind.Revised)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Consensus), ind.Consensus)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.PriorYear), ind.PriorYear)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.Projected), ind.Projected)
            XMLUtil.SaveAttribute(elIndicator, NameOf(ind.DetailsJSON), ind.DetailsJSON)
        Next
        Return el.OuterXml
    End Function

End Class
