' Holds a sampled waveform as a Single array, together with its source item type, base unit,
' timing and value-range metadata, and converts it to and from XML through IXmlSerializable.
' WriteXml writes nine value elements in a fixed order and then, depending on
' WaveSerializationFormat, a Waveform element holding base64 in a CDATA block (Binary), one f
' element per sample (Text), or nothing (None). ReadXml consumes the same elements in the same
' order and uses the written format name to choose how to decode the samples, so the two methods
' must be changed together.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Public Class Wave

    Implements IXmlSerializable
#Region "Properties"
    ''' <summary>
    ''' Backing array for Samples; it holds whatever array was last assigned or read, and is Nothing
    ''' until then.
    ''' </summary>
    Private _wave() As Single
    Public SourceItemType As Measurement.ItemTypes
    Public SourceBaseUnit As RapiDoseFoundation.MeasurementItem.BaseUnits
    ''' <summary>
    ''' These timing and range values are only stored and carried through serialization; nothing in
    ''' this class derives them from the samples.
    ''' </summary>
    Public StartTime As Double
    Public StopTime As Double
    Public Duration As Double
    Public MinValue As Double
    Public MaxValue As Double
    Public SampleInterval As Double
    ''' <summary>
    ''' Chooses how WriteXml encodes the samples; ReadXml follows the format name found in the XML,
    ''' not this field's current value.
    ''' </summary>
    Public WaveSerializationFormat As WaveSerializationFormats = WaveSerializationFormats.Binary
    ''' <summary>
    ''' With None no Waveform element is written, and ReadXml then leaves Samples as it was before
    ''' the read.
    ''' </summary>
    Public Enum WaveSerializationFormats
        Binary
        Text
        None
    End Enum

#End Region

#Region "Methods"
    ''' <summary>
    ''' Get and Set pass the array reference itself, so changes a caller makes to the returned array
    ''' change this wave.
    ''' </summary>
    Property Samples() As Single()
        Get
            Return _wave

        End Get
        Set(ByVal value As Single())
            _wave = value

        End Set

    End Property

    ''' <summary>
    ''' Returns Nothing, the usual result for IXmlSerializable.GetSchema.
    ''' </summary>
    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema

        ' The element sequence in each literal lists the same order that WriteXml writes and
        ' ReadXml reads: Binary and Text both end with a Waveform element, while the layout for
        ' None has none.
        Dim xd_binary = _
            <?xml version="1.0" encoding="UTF-8"?>
            <xs:schema xmlns:xs="http://www.w3.org/2001/XMLSchema">
                <xs:element name="SourceItemType">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SourceBaseUnit">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StartTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StopTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Duration">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MinValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MaxValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SampleInterval">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="WaveSerializationFormat">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Waveform">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Wave">
                    <xs:complexType>
                        <xs:sequence>
                            <xs:element ref="SourceItemType"/>
                            <xs:element ref="SourceBaseUnit"/>
                            <xs:element ref="StartTime"/>
                            <xs:element ref="StopTime"/>
                            <xs:element ref="Duration"/>
                            <xs:element ref="MinValue"/>
                            <xs:element ref="MaxValue"/>
                            <xs:element ref="SampleInterval"/>
                            <xs:element ref="WaveSerializationFormat"/>
                            <xs:element ref="Waveform"/>
                        </xs:sequence>
                    </xs:complexType>
                </xs:element>
            </xs:schema>

        Dim xd_text = _
            <?xml version="1.0" encoding="UTF-8"?>
            <xs:schema xmlns:xs="http://www.w3.org/2001/XMLSchema">
                <xs:element name="SourceItemType">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SourceBaseUnit">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StartTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StopTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Duration">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MinValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MaxValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SampleInterval">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="WaveSerializationFormat">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Waveform">
                    <xs:complexType>
                        <xs:sequence>
                            <xs:element ref="f" maxOccurs="unbounded"/>
                        </xs:sequence>
                    </xs:complexType>
                </xs:element>
                <xs:element name="Wave">
                    <xs:complexType>
                        <xs:sequence>
                            <xs:element ref="SourceItemType"/>
                            <xs:element ref="SourceBaseUnit"/>
                            <xs:element ref="StartTime"/>
                            <xs:element ref="StopTime"/>
                            <xs:element ref="Duration"/>
                            <xs:element ref="MinValue"/>
                            <xs:element ref="MaxValue"/>
                            <xs:element ref="SampleInterval"/>
                            <xs:element ref="WaveSerializationFormat"/>
                            <xs:element ref="Waveform"/>
                        </xs:sequence>
                    </xs:complexType>
                </xs:element>
            </xs:schema>

        Dim xd_empty = _
            <?xml version="1.0" encoding="UTF-8"?>
            <xs:schema xmlns:xs="http://www.w3.org/2001/XMLSchema">
                <xs:element name="SourceItemType">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SourceBaseUnit">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StartTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="StopTime">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Duration">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MinValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="MaxValue">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="SampleInterval">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="WaveSerializationFormat">
                    <xs:complexType mixed="true"/>
                </xs:element>
                <xs:element name="Wave">
                    <xs:complexType>
                        <xs:sequence>
                            <xs:element ref="SourceItemType"/>
                            <xs:element ref="SourceBaseUnit"/>
                            <xs:element ref="StartTime"/>
                            <xs:element ref="StopTime"/>
                            <xs:element ref="Duration"/>
                            <xs:element ref="MinValue"/>
                            <xs:element ref="MaxValue"/>
                            <xs:element ref="SampleInterval"/>
                            <xs:element ref="WaveSerializationFormat"/>
                        </xs:sequence>
                    </xs:complexType>
                </xs:element>
            </xs:schema>


        Return Nothing
    End Function

    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml

        ' Steps past the Wave start element on which the reader begins, so the next read lands on
        ' the first child element.
        reader.Read()
        ' Enum.Parse accepts the names that WriteXml writes with ToString; a name that is not in
        ' the enum throws ArgumentException.
        Me.SourceItemType = System.Enum.Parse(GetType(Measurement.ItemTypes), _
                                              reader.ReadElementContentAsString)
        Me.SourceBaseUnit = System.Enum.Parse(GetType(RapiDoseFoundation.MeasurementItem.BaseUnits), _
                                              reader.ReadElementContentAsString)
        ' Each ReadElementContentAs call reads one element and moves past its end tag, so these
        ' reads must follow exactly the order in which WriteXml writes the elements.
        Me.StartTime = reader.ReadElementContentAsDouble
        Me.StopTime = reader.ReadElementContentAsDouble
        Me.Duration = reader.ReadElementContentAsDouble
        Me.MinValue = reader.ReadElementContentAsDouble
        Me.MaxValue = reader.ReadElementContentAsDouble
        Me.SampleInterval = reader.ReadElementContentAsDouble
        Dim readFormat As WaveSerializationFormats = System.Enum.Parse(GetType(WaveSerializationFormats), _
                                      reader.ReadElementContentAsString)
        ' Only a Waveform element with content has an end tag of its own. None writes no
        ' Waveform, and an empty Text wave writes it self-closing.
        Dim waveformHasEndElement As Boolean = reader.NodeType = XmlNodeType.Element AndAlso Not reader.IsEmptyElement
        ' None has no case here, so nothing is read for it and the reader is already on the Wave
        ' end tag.
        Select Case readFormat
            Case WaveSerializationFormats.Binary
                Dim bytesRead As Long
                ' The array holds 161 bytes, but each call asks for at most 160, a multiple of 4,
                ' so a full chunk holds exactly 40 whole samples.
                Dim buffer(160) As Byte
                Dim Waveform As New System.Collections.Generic.List(Of Single)
                bytesRead = 0

                ' Moves into the Waveform content; the XmlReader base64 decoder skips the CRLF
                ' whitespace that WriteXml places around the CDATA block.
                reader.Read()
                Do
                    ' Chunks are read until a call returns 0; for example, 100 samples (400 bytes)
                    ' arrive as 160, 160 and 80 bytes, and then 0.
                    bytesRead = reader.ReadContentAsBase64(buffer, 0, 160)
                    ' Each group of 4 bytes becomes one Single; a full chunk uses k = 0, 4, …,
                    ' 156, which gives 40 samples.
                    For k As Integer = 0 To bytesRead - 1 Step 4
                        Waveform.Add(BitConverter.ToSingle(buffer, k))
                    Next
                Loop While bytesRead <> 0
                Me.Samples = Waveform.ToArray

            Case WaveSerializationFormats.Text
                ' 300 is only the starting capacity; the list grows for longer waves.
                Dim Waveform As New System.Collections.Generic.List(Of Single)(300)
                reader.Read()
                ' The loop stops at the first node not named f, which is the Waveform end tag or,
                ' when Waveform was self-closing, the Wave end tag.
                Do While reader.Name = "f"
                    Waveform.Add(reader.ReadElementContentAsFloat)
                Loop
                Me.Samples = Waveform.ToArray
        End Select
        ' When Waveform has an end tag, this closes it and the next line closes the enclosing
        ' Wave element.
        If waveformHasEndElement Then reader.ReadEndElement()
        ' Closes Wave and leaves the reader after it, as IXmlSerializable readers must.
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' Writes only the child elements; the enclosing Wave element is written by the caller, such as
    ''' XmlSerializer.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml

        WriteValueElement(writer, "SourceItemType", Me.SourceItemType.ToString)
        WriteValueElement(writer, "SourceBaseUnit", Me.SourceBaseUnit.ToString)
        WriteValueElement(writer, "StartTime", Me.StartTime)
        WriteValueElement(writer, "StopTime", Me.StopTime)
        WriteValueElement(writer, "Duration", Me.Duration)
        WriteValueElement(writer, "MinValue", Me.MinValue)
        WriteValueElement(writer, "MaxValue", Me.MaxValue)
        WriteValueElement(writer, "SampleInterval", Me.SampleInterval)
        WriteValueElement(writer, "WaveSerializationFormat", Me.WaveSerializationFormat.ToString)
        ' None writes no Waveform element at all.
        Select Case Me.WaveSerializationFormat
            Case WaveSerializationFormats.Binary
                writer.WriteStartElement("Waveform")

                'write additional CRLFs before and after base64-encoded wavedata
                Dim lastIndex As Long = Me.Samples.Length - 1
                ' Each sample i occupies bytes 4i to 4i+3; for example, sample 2 fills bytes 8 to
                ' 11, so the array is exactly 4 bytes per sample, and empty when there are no
                ' samples.
                Dim bytes(4 * Samples.Length - 1) As Byte
                Dim sampleBytes(3) As Byte
                For i As Integer = 0 To lastIndex Step 1 'when debugging, change this to small number such as 20
                    ' BitConverter gives the machine's byte order, and BitConverter.ToSingle in
                    ' ReadXml reverses it in the same order.
                    sampleBytes = BitConverter.GetBytes(Me.Samples(i))
                    For j As Integer = 0 To 3 Step 1
                        bytes(i * 4 + j) = sampleBytes(j)
                    Next

                Next
                'this is ugly, but here's how to make a newline without inadvertently producing invalid XML

                writer.WriteWhitespace(vbCrLf)

                ' InsertLineBreaks splits the base64 text into lines of 76 characters, and
                ' wrapping it in CDATA writes it as one node between the two CRLFs.
                writer.WriteCData(System.Convert.ToBase64String(bytes, System.Base64FormattingOptions.InsertLineBreaks))

                writer.WriteWhitespace(vbCrLf)



                writer.WriteEndElement()
            Case WaveSerializationFormats.Text
                writer.WriteStartElement("Waveform")
                ' Samples must be set before writing; for samples 1.5 and 2 this writes
                ' <Waveform><f>1.5</f><f>2</f></Waveform>, and with no samples Waveform is closed
                ' empty.
                For Each item As Single In Me.Samples
                    WriteValueElement(writer, "f", item)
                Next
                writer.WriteEndElement()

        End Select

    End Sub
    ''' <summary>
    ''' Writes one element with a single typed value; each Write call in WriteXml uses it, so its
    ''' output fixes the layout ReadXml parses.
    ''' </summary>
    Private Sub WriteValueElement(ByVal writer As XmlWriter, ByVal Name As String, ByVal Value As Object)
        writer.WriteStartElement(Name)
        ' XmlWriter.WriteValue formats Double and Single values with culture-independent XML
        ' rules, which the ReadElementContentAsDouble and ReadElementContentAsFloat calls parse
        ' back, while strings pass through as text.
        writer.WriteValue(Value)
        writer.WriteEndElement()
    End Sub
#End Region
End Class
