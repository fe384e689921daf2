Imports System.IO
Imports System.Reflection
Imports Xunit
Imports Conn = MultiMeterConnector

''' <summary>
''' The Foundation jobs that load under Mono (no WPF types): converting a connector measurement,
''' saving and reading a session, labels and state texts, version infos and the licensed kV data.
''' </summary>
Public Class FoundationTests

    ''' <summary>
    ''' Every result is active and valid with three significant digits; only the value differs.
    ''' </summary>
    Private Shared Function Result(ByVal value As Object) As Conn.Measurement.ResultItem
        Return New Conn.Measurement.ResultItem With {.Value = value, .Active = True, .IsValid = True, .SignificantDigitCount = 3}
    End Function

    Private Shared Function Wave(ByVal type As Conn.Waveform.WaveformTypes, ByVal channel As Conn.Waveform.SourceChannels, ByVal ParamArray data As Single()) As Conn.Waveform
        ' ValueMax comes from data.Max, so at least one sample is needed, because Max throws on an
        ' empty array.
        Return New Conn.Waveform With {.WaveformType = type, .SourceChannel = channel, .WaveArray = data, .SampleInterval = 0.001, .ValueMax = data.Max}
    End Function

    ''' <summary>
    ''' A mammo exposure as the connector hands it on: two pulses, one time-trigger section and
    ''' three waves, the last on a channel the program does not show.
    ''' </summary>
    Private Shared Function Exposure(ByVal dose As Double, ByVal completed As Boolean) As Conn.Measurement
        ' After conversion, the Mo anode with Rh filter is expected as "Mo / Rh" and tube 0 as
        ' "General".
        Dim src As New Conn.Measurement With {.Completed = completed, .Pulsed = True, .ValidkVValues = True, .TubeID = 0,
            .ModalityType = Conn.Measurement.Modality.Mammo, .TriggerMode = Conn.Measurement.TriggerModes.FreeRun,
            .AnodeMaterial = Conn.kVCoefficientSet.AnodeFilterID.Mo, .FilterMaterial = Conn.kVCoefficientSet.AnodeFilterID.Rh}
        src.StartTime = Result(New Date(2024, 3, 1, 10, 0, 0))
        src.InternalDoseChannel.Dose = Result(dose)
        src.AvekV = Result(28.5)
        src.HVL = Result(0.35)
        src.Pulses.PulseCount = 2
        src.Waves.Add(Wave(Conn.Waveform.WaveformTypes.DoseRate, Conn.Waveform.SourceChannels.Multi, 1, 2, 3))
        src.Waves.Add(Wave(Conn.Waveform.WaveformTypes.kV, Conn.Waveform.SourceChannels.External1, 28, 29))
        src.Waves.Add(Wave(Conn.Waveform.WaveformTypes.DoseRate, Conn.Waveform.SourceChannels.External2, 5))
        For i = 0 To 1
            ' Each pulse carries half the dose and lasts 0.05 s, pulse 1 running from 0.1 to 0.15;
            ' for dose 0.003 each pulse holds 0.0015.
            src.PulseSections.Add(New Conn.Measurement.DosePulse With {.PulseIndex = i, .StartTime = i * 0.1, .EndTime = i * 0.1 + 0.05, .MainSensorDose = dose / 2})
        Next
        src.TimeTriggerSections.Add(New Conn.Measurement.DosePulse With {.EndTime = 0.2})
        Return src
    End Function

    <Fact>
    Public Sub ConvertsAConnectorMeasurementUntilItIsCompleted()
        Dim m As Measurement = Nothing
        ' m starts as Nothing and is created by Convert; while the measurement is not completed,
        ' no waves are taken over.
        MeasurementConverter.Convert(Exposure(0.002, False), m)
        Assert.Empty(m.Waves)
        ' Converting into the same object once the measurement is completed fills it and flags
        ' Completed as changed.
        MeasurementConverter.Convert(Exposure(0.002, True), m)
        Assert.True(CBool(m.Completed.Value))
        Assert.True(m.Completed.IsChanged)
        Assert.Equal(0.002, CDbl(m.InternalDoseChannelDose.Value))
        Assert.Equal(MeasurementItem.BaseUnits.Gray, m.InternalDoseChannelDose.BaseUnit)
        ' kV and HVL are scaled on conversion: 28.5 becomes 28500, and 0.35 becomes 0.00035.
        Assert.Equal(28500.0, CDbl(m.AvekV.Value))
        Assert.Equal(0.00035, CDbl(m.HVL.Value), 10)
        Assert.IsType(Of Date)(m.StartTime.Value)
        Assert.Equal(2L, m.PulseAllCount.Value)
        Assert.Equal("Mo / Rh", m.MammoAnodeFilterCombination.Value)
        Assert.Equal("General", m.TubeType.Value)
        Assert.Equal(Measurement.TriggerModes.FreeRun, m.TriggerMode)
        ' The Multi dose-rate wave becomes InternalDoseRateWave and the External1 kV wave becomes
        ' ExternalkVWave; the External2 wave is dropped.
        Assert.Equal("InternalDoseRateWave ExternalkVWave", String.Join(" ", m.Waves.Select(Function(w) w.SourceItemType)))
        Assert.Equal(New Single() {1, 2, 3}, m.Waves(0).Samples)
        Assert.Equal(2, m.PulseSections.Count)
        Assert.Equal(Measurement.ItemTypes.TimeTrigger, m.TimeTriggerSections.Single.ItemType)
        ' A completed measurement is left as it is: nothing is overwritten or added twice.
        MeasurementConverter.Convert(Exposure(0.5, True), m)
        Assert.Equal(2, m.Waves.Count)
        Assert.Equal(0.002, CDbl(m.InternalDoseChannelDose.Value))
    End Sub

    <Fact>
    Public Sub SavesASessionAndReadsItBack()
        ' Two completed measurements, with doses 0.001 and 0.003.
        Dim session As New MeasurementSession
        For Each dose In {0.001, 0.003}
            Dim m As Measurement = Nothing
            MeasurementConverter.Convert(Exposure(dose, True), m)
            session.Items.Add(m)
        Next
        session.Items(1).UserComment.Value = "second"
        ' UserSetkV is removed from the first item so that the read can show missing items are
        ' restored.
        session.Items(0).Items.Remove(session.Items(0).UserSetkV)
        ' A wave written without samples, and an empty one written as text, end where they began.
        session.Items(0).Waves(0).WaveSerializationFormat = RapiDoseFoundation.Wave.WaveSerializationFormats.None
        session.Items(0).Waves(1).WaveSerializationFormat = RapiDoseFoundation.Wave.WaveSerializationFormats.Text
        session.Items(0).Waves(1).Samples = New Single() {}
        ' SessionIsSaved is False before SaveAs and True after it.
        Assert.False(session.SessionIsSaved)
        Dim fileName = Path.GetTempFileName()
        session.SaveAs(fileName)
        Assert.True(session.SessionIsSaved)

        ' FromXml is private and shared, so it is called through reflection with the file name as
        ' its only argument.
        Dim read = CType(GetType(MeasurementSession).GetMethod("FromXml", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {fileName}), MeasurementSession)
        Assert.Equal(fileName, read.FileName)
        Assert.Equal({0.001, 0.003}, read.Items.Select(Function(m) CDbl(m.InternalDoseChannelDose.Value)))
        ' Items a file lacks are added with their defaults when it is read.
        Assert.Equal("", read.Items(0).UserSetkV.Value)
        Assert.Empty(read.Items(0).Waves(1).Samples)
        Dim second = read.Items(1)
        ' Reading sets each item's ParentList to the read session's Items.
        Assert.Same(read.Items, second.ParentList)
        Assert.Equal("second", second.UserComment.Value)
        Assert.Equal(session.Items(1).StartTime.Value, second.StartTime.Value)
        Assert.Equal(Measurement.ItemTypes.ExternalkVWave, second.Waves(1).SourceItemType)
        Assert.Equal(New Single() {28, 29}, second.Waves(1).Samples)
        ' Pulse 1 of the second measurement holds half of 0.003.
        Assert.Equal(0.0015, second.PulseSections(1).MainSensorDose)
        File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub LabelsAndStateTextsComeFromTheResources()
        Assert.Equal("kVp", MeasurementFormatter.LabelShort(Measurement.ItemTypes.kVp))
        Assert.Equal("Half Value Layer", MeasurementFormatter.LabelLong(Measurement.ItemTypes.HVL))
        Assert.Equal("DR", MeasurementFormatter.LabelVeryShort(Measurement.ItemTypes.InternalDoseChannelDoseRate))
        ' Fallbacks: long to short, very short to short, and the bracketed name when there is none.
        Assert.Equal("Count Rate Overflow", MeasurementFormatter.LabelLong(Measurement.ItemTypes.ChannelCountRateOverflow))
        Assert.Equal("kVp", MeasurementFormatter.LabelVeryShort(Measurement.ItemTypes.kVp))
        Assert.Equal("[LineBreak]", MeasurementFormatter.LabelLong(Measurement.ItemTypes.LineBreak))
        Assert.Equal("Ready to measure", TranslateState.Translation(Conn.State.States.ReadyToMeasure))
        Assert.Equal("Online", TranslateState.Translation(Conn.State.OnlineStates.Online))
        ' A value outside the ErrorLevels enum translates to "-".
        Assert.Equal("-", TranslateState.Translation(CType(99, Conn.State.ErrorLevels)))
    End Sub

    <Fact>
    Public Sub VersionInfosNameTheAssemblies()
        ' The keys are sorted before comparing, so the dictionary's own key order does not matter.
        Assert.Equal({"Licensing", "MultiMeterConnector", "RapiDoseFoundation"}, Version.GetVersionInfos.Keys.OrderBy(Function(k) k))
        Assert.Equal("CyriVan", Version.GetMultiMeterVersionInfos.Keys.Single)
    End Sub

    <Fact>
    Public Sub LicensedKvDataBecomesKvParametersAndACoefficientSet()
        Dim lic As New Licensing.kVData.KVSync With {.Anode = Licensing.kVData.AnodeFilterID.Mo, .Filter = Licensing.kVData.AnodeFilterID.Rh, .TubeID = 7, .CoefficientName = "Mo/Rh"}
        lic.SimpleParameters.Vmax = 49
        lic.A1(2, 3) = 1.5
        ' An Mo anode makes the parameters mammo, with the mammo PPV method, and A1(2, 3) is
        ' copied into a1.
        Dim p = New kVLicenseData.KVSync(lic).ToKVParameters()
        Assert.Equal(CyriVan.KVParameters.Modalities.Mammo, p.ModalityType)
        Assert.Equal(CyriVan.KVParameters.PPVMethods.PPVMammo, p.PPVMethod)
        Assert.Equal(1.5, p.Coefficient(CyriVan.KVParameters.CoeffTypes.a1)(2, 3))
        ' A fresh KVSync converts the same license data into a connector coefficient set carrying
        ' its filter, tube id, name, Vmax and coefficients.
        Dim s = New kVLicenseData.KVSync(lic).ToKVCoefficientSet()
        Assert.Equal(Conn.kVCoefficientSet.AnodeFilterID.Rh, s.Filter)
        Assert.Equal(Conn.kVCoefficientSet.Modality.Mammo, s.ModalityType)
        Assert.Equal("Mo/Rh", s.Name)
        Assert.Equal(7, s.TubeID)
        Assert.Equal(49.0, s.Vmax)
        Assert.Equal(1.5, s.a1(2, 3))
        ' Without an anode the set is a normal (rad/fluoro) one.
        lic.Anode = Licensing.kVData.AnodeFilterID.Unknown
        p = New kVLicenseData.KVSync(lic).ToKVParameters()
        Assert.Equal(CyriVan.KVParameters.Modalities.RadFlu, p.ModalityType)
        Assert.Equal(CyriVan.KVParameters.PPVMethods.PPVStandard, p.PPVMethod)
    End Sub
End Class
