/*
 * Exercises the CyriVan dose library from end to end. Each session test writes an exposure script,
 * points MAGICMAX_EXPOSURES at it and connects a MagicMax. It then loads the configuration store
 * from flash section 0 and runs a DoseSession until the expected measurements complete. The other
 * tests check SessionProfile channel mapping and WaveForm scaling, resampling and drawing, using
 * values built in place. The constructor gives each test a fresh temporary directory; Dispose
 * clears the variable, disposes the connection and deletes the directory.
 */
using System;
using System.Drawing;
using System.IO;
using System.Threading;
using CyriVan;
using Xunit;

// One class: the exposure script is named by a process-wide environment variable.
public class CyriVanTests : IDisposable
{
    /// <summary>
    /// A random 32-hex-digit name keeps each test's files apart from those of any other run.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Measure sets these three fields and NewSession reads them, so NewSession works only after
    /// Measure has connected and taken the profile.
    /// </summary>
    MagicMax mm;
    ConfigurationStore cfg;
    SessionProfile profile;

    public CyriVanTests() { Directory.CreateDirectory(dir); }

    public void Dispose()
    {
        // The variable is process-wide, so it is cleared first to keep the next test from picking
        // up this script. mm stays null in tests that never connect, hence the null-conditional
        // call.
        Environment.SetEnvironmentVariable("MAGICMAX_EXPOSURES", null);
        mm?.Dispose();
        Directory.Delete(dir, true);
    }

    // Connects as the connector does and runs a session until `count` measurements are complete.
    DoseSession Measure(string script, int count, string record = null)
    {
        string file = Path.Combine(dir, "script.txt");
        File.WriteAllText(file, script);
        Environment.SetEnvironmentVariable("MAGICMAX_EXPOSURES", file);
        mm = new MagicMax();
        Assert.True(mm.USBPortOpen() >= 0);
        Assert.True(mm.FlashReadConfig(true));
        cfg = ConfigurationStore.LoadStream(mm.GetFlashSection(0).DataStream);
        // The first session profile, cloned, is the one that NewSession and the wave converters
        // use later in the test.
        profile = cfg.ConfigSessionProfiles.GetByListIndex(0).Clone();
        DoseSession session = NewSession();
        if (record != null) session.SetDebugSaveRawData(record);
        Assert.True(session.Start() >= 0);
        MeasurementResultList results = session.MeasurementResults;
        // Polls at most 100 times at 50 ms, about 5 s, until the count-th result exists and is
        // Completed. The equality check after Stop also fails if more results arrived than
        // expected.
        for (int i = 0; i < 100 && (results.Count < count || !results.GetAt(count - 1).Completed); i++) Thread.Sleep(50);
        session.Stop();
        Assert.Equal(count, results.Count);
        return session;
    }

    DoseSession NewSession()
    {
        var s = new DoseSession(mm, cfg.ConfigModuleInfo, profile, cfg.ConfigKVParameterList.GetByID(1),
                                cfg.ConfigLinParameters, DoseSession.SessionDebugFlags.NoFlags);
        s.MaxMeasurementEndPendingTime = 0.1f;
        return s;
    }

    [Fact]
    public void ConnectReadsTheFlashConfiguration()
    {
        mm = new MagicMax();
        Assert.True(mm.USBPortOpen() >= 0 && mm.FlashReadConfig(true));
        var store = ConfigurationStore.LoadStream(mm.GetFlashSection(0).DataStream);
        ModuleInfo mi = store.ConfigModuleInfo;
        Assert.Equal(ModuleInfo.ModuleTypes.ModuleTypeMultiMeter, mi.ModuleType);
        Assert.Equal("SIM-0001", mi.Serial);
        Assert.Equal(2, mi.SensorCount);
        Sensor s = mi.GetSensorByListIndex(0);
        Assert.Equal(4, s.RayQualitiesCount);
        Assert.Equal("RQR5", s[s.StandardRayQualityIndex]);
        Assert.Equal(1e-8, s.GetFactor(1));
        Assert.Equal("External chamber", mi.GetSensorByID(2).Name);
        Assert.True(store.ConfigKVParameterList.GetByID(1).StandardSet);
        Assert.Equal(new DateTime(2021, 6, 15), new DateTime(mi.CalYear, mi.CalMonth, mi.CalDay));
    }

    [Fact]
    public void DoseChannelMapListsInternalThenExternalDoseChannels()
    {
        var p = new SessionProfile { ChannelCount = 4 };
        var types = new[] { SessionProfile.ChannelTypes.ChannelTypeDoseInternal, SessionProfile.ChannelTypes.ChannelTypeDoseExternal,
                            SessionProfile.ChannelTypes.ChannelTypeKVTop, SessionProfile.ChannelTypes.ChannelTypeDoseInternal };
        for (int i = 0; i < 4; i++) p.ChannelType[i] = types[i];
        // Channels 0 and 3 are internal, 1 is external and 2 is a kV channel. So the internal
        // indices come first in order, then the external one, and 2 is left out.
        Assert.Equal(new[] { 0, 3, 1 }, p.GetDoseChannelMap());
        p.ChannelCount = 0;
        // With ChannelCount at 0 the map is empty even though the types stay set, so only the
        // first ChannelCount entries count.
        Assert.Empty(p.GetDoseChannelMap());
    }

    [Fact]
    public void SessionGivesOneResultPerExposure()
    {
        DoseSession session = Measure("exposure start=0.05 duration=0.1 kV=70 filtration=2.5 rate3=0.01\n" +
                                      "exposure start=0.4 duration=0.2 kV=81 pulses=4 rate3=0.02\n", 2);
        MeasurementResult first = session.MeasurementResults.GetAt(0), second = session.MeasurementResults.GetAt(1);
        // A steady 0.01 on channel 3 for 0.1 s gives 0.01 × 0.1 = 0.001.
        Assert.Equal(0.001, first.FinalDose(3).BaseUnitValue, 5);
        Assert.Equal(70, first.kVp.BaseUnitValue, 1);
        Assert.Equal(2.5, first.Filtration.BaseUnitValue, 2);
        // The expected dose matches the pulse figures below: 4 pulses × 0.025 s × 0.02 = 0.002.
        Assert.Equal(0.002, second.FinalDose(3).BaseUnitValue, 5);
        Assert.Equal(4, second.PulseCount.Value);
        Assert.Equal(0.025, second.AveragePulse.Width.BaseUnitValue, 4);
        session.Dispose();
    }

    [Fact]
    public void ConvertersDrawTheWavesOfAMeasurement()
    {
        DoseSession session = Measure("exposure start=0.05 duration=0.1 kV=70 rate3=0.01\n", 1);
        Measurement m = session.MeasurementResults.GetAt(0).RawMeasurement;
        var w = new WaveForm(1, 10, 1, "Gy/s");
        Assert.True(RawWaveConverter.Convert(ref w, m, session, profile, new[] { 3 }));
        // The steady rate of 0.01 on channel 3 is the peak of its raw wave.
        Assert.Equal(0.01, w.get_ChannelMax(0), 3);
        // Twice as many entries as samples interpolates; each entry still holds the steady rate.
        int start = (int)m.StartIndex, stop = (int)m.StopIndex;
        Assert.True(RawWaveConverter.Convert(ref w, m, session, profile, new[] { 3 }, 2 * (stop - start + 1), start, stop, false));
        Assert.Equal(0.01, w.get_ChannelMax(0), 3);
        Assert.True(kVWaveConverter.Convert(ref w, m, session, profile));
        Assert.Equal((uint)m.kVWaveLength, w.WaveEntryCount);
        Assert.Equal(70, w.get_ChannelMax(0), 1);
        Assert.True(VoltageWaveConverter.Convert(ref w, m, session, profile));
        Assert.Equal(7, w.get_ChannelMax(0), 2);
        // A peak of 7 rounds up to a scale maximum of 10, one times a power of ten.
        Assert.Equal(10, w.get_ChannelScaleMax(0));
        // Halving the curve averages each pair of samples, up to and including the last one.
        int voltageLength = m.VoltageWaveLength;
        Assert.True(VoltageWaveConverter.Convert(ref w, m, session, profile, voltageLength / 2, 0, voltageLength - 1));
        Assert.Equal(7, w.get_ChannelMax(0), 2);
        // Bad input raises each converter's own exception type rather than returning false.
        Assert.Throws<RawWaveConverterException>(() => RawWaveConverter.Convert(ref w, null, session, profile, new[] { 3 }));
        Assert.Throws<VoltageWaveConverterException>(() => VoltageWaveConverter.Convert(ref w, m, session, profile, 10, 5, 6));
        session.Dispose();
    }

    [Fact]
    public void RawRecordingReplaysToTheSameResults()
    {
        string raw = Path.Combine(dir, "raw.txt");
        DoseSession live = Measure("exposure start=0.05 duration=0.1 kV=60 rate3=0.01\n", 1, raw);
        int channels = 0, interval = 0;
        bool quotient = false;
        var header = new DoseSession.DumpFileHeader();
        // Reads only the header of the file the live session recorded through SetDebugSaveRawData.
        Assert.True(DoseSession.GetRawDebugFileHeader(raw, ref channels, ref interval, ref quotient, header));
        Assert.Equal(new[] { 4, 125 }, new[] { channels, interval });
        Assert.Equal("Multi sensor", header.SensorInfo[3]);
        DoseSession replay = NewSession();
        Assert.True(replay.StartDebug(raw));
        // The results are read right after StartDebug returns, with no polling. The two doses must
        // match exactly, with no tolerance.
        Assert.Equal(live.MeasurementResults.GetAt(0).FinalDose(3).BaseUnitValue, replay.MeasurementResults.GetAt(0).FinalDose(3).BaseUnitValue);
        live.Dispose();
        replay.Dispose();
    }

    [Fact]
    public void WaveFormScalesToOneOrTwoTimesAPowerOfTen()
    {
        // A WaveForm with zero channels is rejected.
        Assert.Throws<WaveFormException>(() => new WaveForm(0, 4, 0.1, "V"));
        var w = new WaveForm(2, 4, 0.1, "V");
        w.WaveEntryCount = 2;
        w.SetValue(0, 0, 730);
        w.SetValue(1, 1, 100);
        w.RecalcScaleMaxMin();
        // Channel 0's 730 rounds up to 800 and its indexer gives 200. Channel 1's 100 stays 100,
        // with 20. ScaleMax is the larger of the two channel maxima.
        Assert.Equal(new[] { 800.0, 200, 100, 20 }, new[] { w.get_ChannelScaleMax(0), w[0], w.get_ChannelScaleMax(1), w[1] });
        Assert.Equal(800, w.ScaleMax);
    }

    [Fact]
    public void ResampleTakesTheAreaOfEachWindowFromTheStartIndex()
    {
        var w = new WaveForm(1, 8, 0.1, "V");
        w.WaveEntryCount = 6;
        // Entry i holds i + 1, so index 1 holds 2.
        for (uint i = 0; i < 6; i++) w.SetValue(0, i, i + 1);
        WaveForm r = w.Resample(1, 5, 2);
        // Windows of 2.5 samples from index 1: 2 + 3 + 0.5 * 4 and 0.5 * 4 + 5 + 6.
        Assert.Equal(new[] { 7.0, 13 }, new[] { r.GetValue(0, 0), r.GetValue(0, 1) });
    }

    [Fact]
    public void DrawPointsFollowTheScaleAndClampOutside()
    {
        var w = new WaveForm(1, 3, 0.1, "V") { Smoothing = 1 };
        Point[] points = null;
        // With no entries yet nothing can be drawn, so false is returned and points is left alone.
        Assert.False(w.GetDrawPoints(ref points, 0, 100, 200, WaveForm.YScaleModes.FixScale));
        w.WaveEntryCount = 3;
        w.SetValue(0, 0, 100);
        w.SetValue(0, 1, 300);
        w.SetValue(0, 2, -10);
        Assert.True(w.GetDrawPoints(ref points, 0, 100, 200, WaveForm.YScaleModes.FixScale));
        // 100 lands mid-height at 50. 300 lies above the scale and -10 below it, so they clamp to
        // -1 and 101, one pixel outside each edge.
        Assert.Equal(new[] { 50, -1, 101 }, Array.ConvertAll(points, p => p.Y));
        // A zero as the third argument is rejected with WaveFormException.
        Assert.Throws<WaveFormException>(() => w.GetDrawPoints(ref points, 0, 0, 200, WaveForm.YScaleModes.FixScale));
    }
}
