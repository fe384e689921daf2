// Stand-in for the meter's native engine: a dose session of the simulated meter. A session thread
// fills the data store with one line every Intervall us (timestamp in us, then the cumulative
// counts of each channel) from the exposure script, or from a raw recording on replay, and an
// analyzer turns the lines into measurement results (trigger, dose, rate, kV, HVL, pulses, waves).
//
// Raw recording format (SetDebugSaveRawData, read by StartDebug/StartStreamDebug): text lines
//   channels N / interval us / quotient 0|1 / module type major minor / background b0 .. bN-1
//   / sensor ch name (one per channel) / data, then one line per sample: timestamp c0 .. cN-1
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading;

namespace MagicMaxEngine
{
    internal unsafe partial struct CDoseSession
    {
        public const int StateInit = 0, StateStop = 1, StateRun = 2, StatePaused = 3;

        public static CDoseSession* Create(CMagicMax* mm, CModuleInfo* module, CSessionProfile* profile, CKVParameters* kv, CLinParameters* lin, uint flags)
        {
            if (profile == null || profile->Intervall <= 0 || profile->ChannelCount <= 0 || profile->ChannelCount > CSessionProfile.MaxChannels)
                throw new ArgumentException("session profile error");
            CDoseSession* s = Native.Alloc<CDoseSession>();
            try
            {
                s->MagicMax = mm;
                s->Profile = *profile;
                if (kv != null) s->KVSet = *kv;
                s->DebugFlags = flags;
                s->DoseCorrectionActive = true;
                s->MaxMeasurementEndPendingTime = 0.5f;
                s->MeasRingTimeSpan = 300;
                Simulation sim = new Simulation(s, module, lin);
                lock (Engine.Sync) Engine.Sessions[(IntPtr)s] = sim;
                return s;
            }
            catch
            {
                Native.Free(s);
                throw;
            }
        }

        static Simulation Sim(CDoseSession* s) { lock (Engine.Sync) return Engine.Sessions[(IntPtr)s]; }

        public static int Start(CDoseSession* s) { return Sim(s).Start(null, true); }
        public static bool StartStreamDebug(CDoseSession* s, string file) { return Sim(s).Start(file, true) >= 0; }
        public static bool StartDebug(CDoseSession* s, string file) { return Sim(s).Start(file, false) >= 0; }
        public static void Stop(CDoseSession* s) { Sim(s).Stop(); }
        public static void Pause(CDoseSession* s) { Sim(s).Pause(true); }
        public static void Resume(CDoseSession* s) { Sim(s).Pause(false); }
        public static void SetDebugSaveRawData(CDoseSession* s, string file) { Sim(s).RecordFile = file; }
        public static void SetNewkVCoeffSet(CDoseSession* s, CKVParameters* kv) { lock (Engine.Sync) s->KVSet = *kv; }
        public static void SetTriggerMode(CDoseSession* s, int mode) { lock (Engine.Sync) s->TriggerMode = mode; }

        /// <summary>Reads the header of a raw recording; false when the file holds none.</summary>
        public static bool GetRawDebugFileHeader(string file, out int channels, out int interval, out bool quotient, TDebugRawDumpExtended* header)
        {
            channels = interval = 0;
            quotient = false;
            if (!File.Exists(file)) return false;
            foreach (string line in File.ReadLines(file))
            {
                string[] t = line.Split(new[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
                if (t.Length == 0 || t[0] == "#") continue;
                if (t[0] == "data") break;
                string[] nums = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                switch (t[0])
                {
                    case "channels": channels = int.Parse(t[1]); break;
                    case "interval": interval = int.Parse(t[1]); break;
                    case "quotient": quotient = t[1] == "1"; break;
                    case "module":
                        header->ModuleType = int.Parse(nums[1]); header->ModuleVersionMajor = int.Parse(nums[2]); header->ModuleVersionMinor = int.Parse(nums[3]);
                        break;
                    case "background":
                        for (int i = 1; i < nums.Length && i <= 8; i++) header->TickBackground[i - 1] = double.Parse(nums[i], CultureInfo.InvariantCulture);
                        break;
                    case "sensor":
                        int ch = int.Parse(t[1]);
                        if (ch >= 0 && ch < 8) Native.SetString(header->SensorInfo[ch], 64, t.Length > 2 ? t[2] : "");
                        break;
                }
            }
            return channels > 0 && interval > 0;
        }
    }

    internal static unsafe class Engine
    {
        public static readonly object Sync = new object();
        public static readonly Dictionary<IntPtr, Simulation> Sessions = new Dictionary<IntPtr, Simulation>();

        public static void DestroySession(CDoseSession* s)
        {
            Simulation sim;
            lock (Sync)
            {
                if (!Sessions.TryGetValue((IntPtr)s, out sim)) return;
                Sessions.Remove((IntPtr)s);
            }
            sim.Stop();
            sim.Release();
        }

        public static void SetLinearization(uint table, bool active)
        {
            lock (Sync)
                foreach (Simulation sim in Sessions.Values)
                    if (sim.S->SessionLinTable == table) sim.SetLinearization(active);
        }
    }

    /// <summary>Managed state of one session: the thread, the script or replay, the open measurement.</summary>
    internal sealed unsafe class Simulation
    {
        static readonly string[] UnitNames = { "T", "C", "Gy", "V", "m", "g", "cd/m²", "Gym²", "As", "A", "lux" };
        static uint nextLinTable = 1;
        const double KvChannelCounts = 1000;   // counts per sample of the kV bottom channel while exposed

        public CDoseSession* S;
        public string RecordFile;
        readonly double[] baseFactor = new double[8];
        readonly string[] units = new string[8];
        readonly string[] sensorNames = new string[8];
        readonly double[] acc = new double[8];
        readonly List<IntPtr> retired = new List<IntPtr>();
        readonly Stopwatch clock = new Stopwatch();
        readonly int channels, values, trigger;
        readonly double dt, linFactor = 1, kvResponse;
        readonly int moduleType, moduleVersion;
        int kvTop = -1, kvMiddle = -1, kvBottom = -1;
        Thread thread;
        volatile bool quit;
        bool running;
        Script script;
        List<uint[]> replay;
        double[] recordedBackground;   // counts per sample, from the recording's background line on replay
        int replayPos;
        StreamWriter recorder;
        DateTime startTime;
        Meas cur;

        sealed class Meas
        {
            public CMeasurementResult* R;
            public CMeasurement* M;
            public int Start, Stop, Current;
            public List<int[]> Sections = new List<int[]>();
            public double SumK, SumK2, MaxK, SumTop, SumMiddle, SumBottom;
            public int KCount;
        }

        public Simulation(CDoseSession* s, CModuleInfo* module, CLinParameters* lin)
        {
            S = s;
            CSessionProfile* p = &s->Profile;
            channels = p->ChannelCount;
            values = channels + 1;
            dt = p->Intervall / 1e6;
            moduleType = module != null ? module->ModuleType : 0;
            moduleVersion = module != null ? module->Version : 0;
            kvResponse = module != null ? module->KvResponse : 10;
            trigger = -1;
            for (int ch = 0; ch < channels; ch++)
            {
                int type = p->ChannelType[ch];
                baseFactor[ch] = 1;
                units[ch] = "";
                sensorNames[ch] = "";
                if (type == 3) kvTop = ch;
                if (type == 4) kvMiddle = ch;
                if (type == 5) kvBottom = ch;
                if (type != 1 && type != 2) continue;
                CSensor* sensor = FindSensor(module, p->SensorAssignment[ch]);
                if (sensor == null) throw new ArgumentException("no sensor " + p->SensorAssignment[ch] + " for channel " + ch);
                int rq = p->RayQualityIndex[ch] >= 0 && p->RayQualityIndex[ch] < sensor->RayQualitiesCount ? p->RayQualityIndex[ch] : sensor->StandardRayQualityIndex;
                baseFactor[ch] = sensor->Ext->Factor[rq] * (p->UseSensorUserFactors ? sensor->UserFactor : 1);
                units[ch] = sensor->BaseUnit >= 0 && sensor->BaseUnit < UnitNames.Length ? UnitNames[sensor->BaseUnit] : new string(sensor->Ext->UserUnit);
                sensorNames[ch] = new string(sensor->Ext->Name);
                if (trigger < 0 || ch == p->TriggerChIndex) trigger = ch;
            }
            if (lin != null && lin->Enabled)
            {
                s->SessionLinTable = nextLinTable++;
                linFactor = lin->MasterFactor;
            }
            SetLinearization(true);
            long lines = Math.Min(Math.Max((long)(p->MaxStoreTime / dt), 1000), 4000000);
            s->DataStore_result = NewStore((int)lines);
            s->Results = Native.Alloc<CMeasurementResultList>();
            s->Results->Capacity = 4096;
            s->Results->Items = (CMeasurementResult**)Module1.@new((uint)(sizeof(IntPtr) * 4096));
            s->Results->SeenIndex = s->Results->CurrentIndex = -1;
        }

        static CSensor* FindSensor(CModuleInfo* module, int id)
        {
            for (int i = 0; module != null && i < module->SensorCount; i++)
                if (module->Sensors[i].ID == id) return &module->Sensors[i];
            return null;
        }

        CDataStore* NewStore(int lines)
        {
            CDataStore* ds = Native.Alloc<CDataStore>();
            ds->m_MaxValues = values;
            ds->m_MaxPoints = lines;
            ds->m_ChannelCount = channels;
            ds->m_IntervalMs = S->Profile.Intervall;
            ds->m_pData = (uint*)Module1.@new((uint)(lines * values * sizeof(uint)));
            return ds;
        }

        public void SetLinearization(bool active)
        {
            for (int ch = 0; ch < channels; ch++)
                S->ConversionFactor[ch] = baseFactor[ch] * (active && (S->Profile.ChannelType[ch] == 1 || S->Profile.ChannelType[ch] == 2) ? linFactor : 1);
        }

        /// <summary>Starts live (file null) or replays a raw recording, paced in real time or at once.</summary>
        public int Start(string file, bool paced)
        {
            if (file == null && (S->MagicMax == null || S->MagicMax->ConStates == 0)) return -1;
            lock (Engine.Sync)
            {
                if (S->SessionState == CDoseSession.StateRun) return 0;
                script = Script.Load();
                if (file != null)
                {
                    replay = new List<uint[]>();
                    bool data = false;
                    foreach (string line in File.ReadLines(file))
                    {
                        if (data) replay.Add(Array.ConvertAll(line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries), uint.Parse));
                        else if (line.StartsWith("background ")) recordedBackground = Array.ConvertAll(line.Substring(11).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries), b => double.Parse(b, CultureInfo.InvariantCulture));
                        else data = line.Trim() == "data";
                    }
                    if (replay.Exists(l => l.Length != values)) throw new InvalidDataException("channel count of the recording does not fit the session");
                    if (replay.Count > S->DataStore_result->m_MaxPoints)
                    {
                        Module1.CDataStore_DeleteData(S->DataStore_result->m_pData);
                        Native.Free(S->DataStore_result);
                        S->DataStore_result = NewStore(replay.Count);
                    }
                }
                if (RecordFile != null) OpenRecorder();
                startTime = DateTime.Now;
                S->SessionState = CDoseSession.StateRun;
                S->LoopState = 1;
                running = true;
                if (file == null) S->MagicMax->ConStates = 2;
            }
            if (!paced)
            {
                lock (Engine.Sync)
                {
                    while (replayPos < replay.Count) Append(replay[replayPos++]);
                    if (cur != null) Finish();
                    S->SessionState = CDoseSession.StateStop;
                    S->LoopState = 0;
                    CloseRecorder();
                }
                return 0;
            }
            quit = false;
            clock.Restart();
            thread = new Thread(Loop) { IsBackground = true, Name = "MagicMax session" };
            thread.Start();
            return 0;
        }

        void OpenRecorder()
        {
            recorder = new StreamWriter(RecordFile, false);
            recorder.WriteLine("# MagicMax raw recording");
            recorder.WriteLine("channels " + channels);
            recorder.WriteLine("interval " + S->Profile.Intervall);
            recorder.WriteLine("quotient " + (S->Profile.UseQuotient ? 1 : 0));
            recorder.WriteLine("module " + moduleType + " " + moduleVersion + " 0");
            string bg = "background";
            for (int ch = 0; ch < channels; ch++) bg += " " + Background(ch).ToString(CultureInfo.InvariantCulture);
            recorder.WriteLine(bg);
            for (int ch = 0; ch < channels; ch++) recorder.WriteLine("sensor " + ch + " " + sensorNames[ch]);
            recorder.WriteLine("data");
        }

        void CloseRecorder()
        {
            if (recorder != null) recorder.Dispose();
            recorder = null;
        }

        void Loop()
        {
            while (!quit)
            {
                lock (Engine.Sync)
                {
                    if (S->SessionState == CDoseSession.StateRun) Step();
                }
                Thread.Sleep(10);
            }
        }

        void Step()
        {
            CDataStore* ds = S->DataStore_result;
            long target = (long)(clock.Elapsed.TotalSeconds / dt);
            while (ds->m_LineIndex <= target && !quit)
            {
                if (ds->m_LineIndex >= ds->m_MaxPoints)
                {
                    // store full: the loop ends with an overflow
                    if (cur != null) { cur.M->DataStoreOverflow = true; Finish(); }
                    S->LoopErrorCode = 9;
                    S->LoopState = 0;
                    S->SessionState = CDoseSession.StateStop;
                    quit = true;
                    return;
                }
                if (replay != null && replayPos >= replay.Count) break;
                Append(replay != null ? replay[replayPos++] : Generate(ds->m_LineIndex));
            }
            if (cur != null && replay != null && replayPos >= replay.Count) Finish();
            if (cur != null) Publish(false);
        }

        uint[] Generate(int n)
        {
            double t = n * dt;
            uint[] line = new uint[values];
            line[0] = (uint)((long)n * S->Profile.Intervall);
            Exposure on = script.Exposures.Find(e => e.On(t));
            for (int ch = 0; ch < channels; ch++)
            {
                int type = S->Profile.ChannelType[ch];
                double counts = 0;
                if (type == 1 || type == 2)
                {
                    counts = script.Background[ch] * dt;
                    foreach (Exposure e in script.Exposures)
                        if (e.On(t)) counts += e.Rate[ch] * dt / baseFactor[ch];
                }
                else if (on != null && type == 3) counts = KvChannelCounts * on.kVAt(t) / kvResponse;
                else if (on != null && type == 4) counts = KvChannelCounts / (1 + on.Filtration / 10);
                else if (on != null && type == 5) counts = KvChannelCounts;
                acc[ch] += counts;
                line[ch + 1] = (uint)Math.Round(acc[ch]);
            }
            return line;
        }

        double Background(int ch)
        {
            CMagicMax* mm = S->MagicMax;
            if (recordedBackground != null) return S->Profile.UseBackgroundCompensation ? recordedBackground[ch] : 0;
            return mm != null && mm->BackCompDone && S->Profile.UseBackgroundCompensation ? mm->Background[ch] * dt : 0;
        }

        uint Value(int line, int ch) { return S->DataStore_result->m_pData[line * values + ch + 1]; }

        double Delta(int line, int ch) { return line > 0 ? (double)(Value(line, ch) - Value(line - 1, ch)) : 0; }

        void Append(uint[] line)
        {
            CDataStore* ds = S->DataStore_result;
            int n = ds->m_LineIndex;
            for (int i = 0; i < values; i++) ds->m_pData[n * values + i] = line[i];
            ds->m_LineIndex = n + 1;
            if (recorder != null) recorder.WriteLine(string.Join(" ", line));
            Analyze(n);
        }

        double Threshold()
        {
            if (S->OverrideTriggerLevel > 0) return S->OverrideTriggerLevel;
            // at least 1.5 counts a sample, so single background counts never trigger
            return Math.Max(1.5, S->Profile.LimitMeas * dt / S->ConversionFactor[trigger]);
        }

        void Analyze(int n)
        {
            if (n == 0 || trigger < 0) return;
            bool on = S->TriggerMode == 1 || Delta(n, trigger) - Background(trigger) > Threshold();
            if (cur == null)
            {
                if (!on) return;
                NewMeasurement(n);
            }
            cur.Current = n;
            float k = 0, v = 0;
            if (on)
            {
                if (cur.Sections.Count == 0 || cur.Sections[cur.Sections.Count - 1][1] != n - 1) cur.Sections.Add(new[] { n, n });
                cur.Sections[cur.Sections.Count - 1][1] = n;
                cur.Stop = n;
                double bottom = kvBottom >= 0 ? Delta(n, kvBottom) : 0;
                if (bottom > 0 && kvTop >= 0)
                {
                    v = (float)(Delta(n, kvTop) / bottom);
                    k = (float)(S->KVSet.Gain * v);
                    cur.SumK += k; cur.SumK2 += k * k; cur.MaxK = Math.Max(cur.MaxK, k); cur.KCount++;
                    cur.SumTop += Delta(n, kvTop); cur.SumBottom += bottom;
                    if (kvMiddle >= 0) cur.SumMiddle += Delta(n, kvMiddle);
                }
            }
            AddWaveSample(n - cur.Start, k, v);
            if (!on && (n - cur.Stop) * dt > S->MaxMeasurementEndPendingTime && S->TriggerMode != 1) Finish();
        }

        void NewMeasurement(int n)
        {
            CMeasurementResultList* list = S->Results;
            if (list->Count >= list->Capacity) return;
            cur = new Meas { Start = n, Stop = n, Current = n, R = Results.New(list->Count) };
            cur.M = cur.R->RawMeasurement;
            cur.R->StartFileTime = startTime.AddSeconds(n * dt).ToFileTime();
            cur.R->TimeStampStart = cur.M->TimeStampStart = S->DataStore_result->m_pData[n * values];
            cur.M->TimeStampStartTick = (uint)n;
            cur.M->StartIndex = n;
            cur.M->TriggerMode = S->TriggerMode;
            cur.M->MeasInProgress = true;
            cur.M->ValidWaveLink = true;
            cur.M->AnodeID = S->KVSet.AnodeID;
            cur.M->FilterID = S->KVSet.FilterID;
            cur.M->TubeID = S->KVSet.TubeID;
            cur.M->kVParametersID = S->KVSet.ID;
            cur.R->BackgroundCompensated = (recordedBackground != null ? Array.Exists(recordedBackground, b => b != 0) : S->MagicMax != null && S->MagicMax->BackCompDone) && S->Profile.UseBackgroundCompensation;
            for (int ch = 0; ch < channels; ch++) cur.M->HighLevelBackgroundRatePerSample[ch] = Background(ch);
            list->Items[list->Count] = cur.R;
            list->Count++;
        }

        void AddWaveSample(int i, float k, float v)
        {
            CMeasurement* m = cur.M;
            if (i >= m->WaveCapacity)
            {
                int cap = Math.Max(1024, m->WaveCapacity * 2);
                float* nk = (float*)Module1.@new((uint)(cap * sizeof(float)));
                float* nv = (float*)Module1.@new((uint)(cap * sizeof(float)));
                for (int j = 0; j < m->WaveCapacity; j++) { nk[j] = m->kVWave[j]; nv[j] = m->VoltageWave[j]; }
                // the old blocks may still be read by the wrapper: freed with the session
                if (m->kVWave != null) { retired.Add((IntPtr)m->kVWave); retired.Add((IntPtr)m->VoltageWave); }
                m->kVWave = nk;
                m->VoltageWave = nv;
                m->WaveCapacity = cap;
            }
            m->kVWave[i] = k;
            m->VoltageWave[i] = v;
        }

        /// <summary>Closes the open measurement: time filter, pulse analysis, final values.</summary>
        void Finish()
        {
            Meas m = cur;
            CMeasurement* raw = m.M;
            raw->StopIndex = m.Stop;
            if (S->Profile.UseTimePostFilter)
            {
                double peak = 0;
                for (int n = m.Start; n <= m.Stop; n++) peak = Math.Max(peak, Delta(n, trigger));
                int first = m.Stop, last = m.Start;
                for (int n = m.Start; n <= m.Stop; n++)
                    if (Delta(n, trigger) >= S->Profile.TimePostFilterThreshold * peak) { first = Math.Min(first, n); last = n; }
                raw->FilterSections[0] = new TDataSection { StartIndex = first, StopIndex = last, StartTime = (int)S->DataStore_result->m_pData[first * values] };
                raw->FilterSectionCount = 1;
                raw->PostFiltered = true;
            }
            AnalyzePulses(m);
            Publish(true);
            raw->MeasInProgress = false;
            m.R->Completed = true;
            m.R->UpdateCount++;
            cur = null;
        }

        double Dose(int ch, int from, int to)
        {
            double counts = (double)Value(to, ch) - (from > 0 ? Value(from - 1, ch) : 0) - Background(ch) * (to - from + 1);
            return counts * S->ConversionFactor[ch];
        }

        void AnalyzePulses(Meas m)
        {
            CPulseRawResultList* prl = m.M->PulseRawList;
            int count = m.Sections.Count;
            prl->Sections = Native.AllocArray<TDataSection>(count);
            prl->Typical = (bool*)Module1.@new((uint)Math.Max(count, 1));
            List<double> widths = m.Sections.ConvertAll(sec => (double)(sec[1] - sec[0] + 1));
            List<double> sorted = new List<double>(widths);
            sorted.Sort();
            double median = count > 0 ? sorted[count / 2] : 0;
            List<int> all = new List<int>(), typical = new List<int>();
            for (int i = 0; i < count; i++)
            {
                prl->Sections[i] = new TDataSection { StartIndex = m.Sections[i][0], StopIndex = m.Sections[i][1], StartTime = (int)S->DataStore_result->m_pData[m.Sections[i][0] * values] };
                prl->Typical[i] = Math.Abs(widths[i] - median) <= 0.2 * median;
                prl->TotalSamplesInDutyCycles += (int)widths[i];
                all.Add(i);
                if (prl->Typical[i]) typical.Add(i);
            }
            prl->SectionCount = count;
            prl->TypicalSectionCount = typical.Count;
            prl->IsAnalyzed = true;
            prl->IsPulsed = count > 1;
            prl->IsFirstPulseNormal = count > 0 && prl->Typical[0];
            prl->IsLastPulseNormal = count > 0 && prl->Typical[count - 1];
            m.R->IsPulsed = count > 1;
            SetSimple(&m.R->PulseCount, count);
            SetSimple(&m.R->TypicalPulseCount, typical.Count);
            TPulses* p = &m.R->Pulses;
            FillPulses(m, all, &p->AvgPulse, &p->MinWidthPulse, &p->MaxWidthPulse, &p->MinDosePulse, &p->MaxDosePulse);
            FillPulses(m, typical, &p->TypicalPulse, &p->MinWidthTypicalPulse, &p->MaxWidthTypicalPulse, &p->MinDoseTypicalPulse, &p->MaxDoseTypicalPulse);
        }

        void FillPulses(Meas m, List<int> set, CPulseResult* avg, CPulseResult* minW, CPulseResult* maxW, CPulseResult* minD, CPulseResult* maxD)
        {
            if (set.Count == 0) return;
            Func<int, double> width = i => m.Sections[i][1] - m.Sections[i][0] + 1;
            Func<int, double> dose = i => Dose(trigger, m.Sections[i][0], m.Sections[i][1]);
            Comparison<int> byWidth = (a, b) => width(a).CompareTo(width(b)), byDose = (a, b) => dose(a).CompareTo(dose(b));
            List<int> w = new List<int>(set), d = new List<int>(set);
            w.Sort(byWidth);
            d.Sort(byDose);
            FillPulse(m, avg, set, -1);
            FillPulse(m, minW, new List<int> { w[0] }, w[0]);
            FillPulse(m, maxW, new List<int> { w[w.Count - 1] }, w[w.Count - 1]);
            FillPulse(m, minD, new List<int> { d[0] }, d[0]);
            FillPulse(m, maxD, new List<int> { d[d.Count - 1] }, d[d.Count - 1]);
        }

        /// <summary>Mean width, pause, pulse rate, dose and dose rate of the given pulses.</summary>
        void FillPulse(Meas m, CPulseResult* p, List<int> set, int index)
        {
            double width = 0, pause = 0, period = 0;
            int pauses = 0;
            foreach (int i in set)
            {
                width += (m.Sections[i][1] - m.Sections[i][0] + 1) * dt;
                if (i + 1 < m.Sections.Count)
                {
                    pause += (m.Sections[i + 1][0] - m.Sections[i][1] - 1) * dt;
                    period += (m.Sections[i + 1][0] - m.Sections[i][0]) * dt;
                    pauses++;
                }
            }
            width /= set.Count;
            p->PulseIndex = index;
            SetValue(&p->Width, width, "s", 0, true);
            SetValue(&p->Pause, pauses > 0 ? pause / pauses : 0, "s", 0, true);
            SetValue(&p->PulseRate, period > 0 ? pauses / period : 0, "Hz", 0, true);
            for (int ch = 0; ch < channels; ch++)
            {
                double dose = 0;
                foreach (int i in set) dose += Dose(ch, m.Sections[i][0], m.Sections[i][1]);
                dose /= set.Count;
                SetValue(&p->ChannelSets[2 * ch], dose, units[ch], (int)Math.Round(dose / S->ConversionFactor[ch]), true);
                SetValue(&p->ChannelSets[2 * ch + 1], width > 0 ? dose / width : 0, units[ch] + "/s", 0, true);
            }
        }

        /// <summary>Writes the current values of the open measurement into its native result.</summary>
        void Publish(bool final)
        {
            Meas m = cur;
            CMeasurement* raw = m.M;
            CMeasurementResult* r = m.R;
            int samples = m.Stop - m.Start + 1;
            raw->StopIndex = m.Stop;
            raw->CurrentIndex = final ? m.Stop : m.Current;
            raw->kV = new TValueSet { RawValue = (uint)samples, RawFiltered = (uint)samples, RawFinal = (uint)samples, FinalValue = samples * dt };
            double filtered = raw->FilterSectionCount > 0 ? (raw->FilterSections[0].StopIndex - raw->FilterSections[0].StartIndex + 1) * dt : samples * dt;
            SetValue(&r->FilteredkV, filtered, "s", samples, true);
            int window = Math.Max(1, (int)(0.1 / dt));
            CSessionProfile* p = &S->Profile;
            CKVParameters* kv = &S->KVSet;
            bool validkV = m.KCount > 0 && kv->Gain > 0 && p->UsePostKV;
            bool corrected = validkV && S->DoseCorrectionActive && kv->DoseCorrectionLevel != 0;
            r->IsCorrected = corrected;
            r->CorrectionFactor = raw->DoseCorrectionFactor = corrected ? kv->DoseCorrectionFactor : 1;
            for (int ch = 0; ch < channels; ch++)
            {
                double dose = Dose(ch, m.Start, m.Stop) * (ch == trigger ? r->CorrectionFactor : 1);
                SetValue(&r->ChannelSets[3 * ch], dose, units[ch], (int)Math.Round(dose / S->ConversionFactor[ch]), true);
                SetValue(&r->ChannelSets[3 * ch + 1], dose / filtered, units[ch] + "/s", 0, true);
                int from = Math.Max(m.Start, m.Current - window + 1);
                double display = final ? dose / filtered : Dose(ch, from, m.Current) / ((m.Current - from + 1) * dt);
                SetValue(&r->ChannelSets[3 * ch + 2], display, units[ch] + "/s", 0, true);
            }
            if (p->UseQuotient && p->DivisorChIndex < channels && p->DividentChIndex < channels)
            {
                double divisor = Dose(p->DivisorChIndex, m.Start, m.Stop);
                SetValue(&r->DoseRatio, divisor != 0 ? Dose(p->DividentChIndex, m.Start, m.Stop) / divisor : 0, "", 0, divisor != 0);
            }
            Func<double, double> poly = x => kv->kVPolynomFactorA + kv->kVPolynomFactorB * x + kv->kVPolynomFactorC * x * x;
            double avekV = validkV ? poly(m.SumK / m.KCount) : 0, kVp = validkV ? poly(m.MaxK) : 0, ppv = validkV ? poly(m.SumK2 / m.SumK) : 0;
            double filtration = validkV && m.SumMiddle > 0 ? 10 * (m.SumBottom / m.SumMiddle - 1) : 0;
            double hvl = validkV ? kv->HvlCorrectionCoefficientA + kv->HvlCorrectionCoefficientB * avekV + kv->HvlCorrectionCoefficientC * filtration : 0;
            r->ValidkVValues = raw->ValidkVValues = validkV;
            SetValue(&r->AvekV, avekV, "kV", 0, validkV);
            SetValue(&r->kVp, kVp, "kV", 0, validkV);
            SetValue(&r->kVpp, ppv, "kV", 0, validkV);
            SetValue(&r->HVL, hvl, "mmAl", 0, validkV);
            SetValue(&r->Filtration, filtration, "mmAl", 0, validkV);
            raw->AvekV = new TValueSet { FinalValue = avekV };
            raw->kVp = new TValueSet { FinalValue = kVp };
            raw->HVL = new TValueSet { FinalValue = hvl };
            raw->TotalFiltration = filtration;
            raw->ValidkVWave = validkV;
            raw->kVWaveLength = samples;
            raw->ValidVoltageWave = m.KCount > 0;
            raw->VoltageWaveLength = samples;
            r->ManualDoseCorrectionFactor = 1;
            r->IsMammoMeasurement = kv->ModalityType == 1;
            double main = Dose(trigger, m.Start, m.Stop) * r->CorrectionFactor;
            SetValue(&r->CorrectedDose, main, units[trigger], 0, true);
            SetValue(&r->CorrectedRate, main / filtered, units[trigger] + "/s", 0, true);
            r->UpdateCount++;
        }

        static void SetValue(TResultValueSet* v, double value, string unit, int count, bool valid)
        {
            string[] prefixes = { "p", "n", "µ", "m", "", "k", "M", "G" };
            int exp = value == 0 || double.IsNaN(value) ? 0 : Math.Max(-12, Math.Min(9, (int)Math.Floor(Math.Log10(Math.Abs(value)) / 3) * 3));
            v->Changed = v->BaseUnitValue != value;
            v->DisplayValueChanged = v->Changed;
            v->BaseUnitValue = v->DisplayUnitValue = value;
            v->DisplayValueExponent = exp;
            v->DisplayValue = value / Math.Pow(10, exp);
            v->CountValue = count;
            v->DecimalDigitCount = 3;
            v->Active = true;
            v->RangeValidity = valid ? 1 : 0;
            Native.SetString(v->StrDisplayValue, 32, v->DisplayValue.ToString("0.000", CultureInfo.InvariantCulture));
            Native.SetString(v->StrDisplayUnit, 16, prefixes[exp / 3 + 4] + unit);
        }

        static void SetSimple(TResultSimpleSet* v, int value)
        {
            v->Changed = v->Value != value;
            v->Value = value;
            v->Active = true;
            Native.SetString(v->StrDisplayValue, 32, value.ToString(CultureInfo.InvariantCulture));
        }

        public void Pause(bool pause)
        {
            lock (Engine.Sync)
            {
                if (pause && S->SessionState == CDoseSession.StateRun) { clock.Stop(); S->SessionState = CDoseSession.StatePaused; }
                if (!pause && S->SessionState == CDoseSession.StatePaused) { clock.Start(); S->SessionState = CDoseSession.StateRun; }
            }
        }

        /// <summary>Ends the session; an open measurement is completed. The loop state is kept.</summary>
        public void Stop()
        {
            quit = true;
            if (thread != null && thread != Thread.CurrentThread) thread.Join();
            lock (Engine.Sync)
            {
                if (!running) return;
                running = false;
                if (cur != null) Finish();
                CloseRecorder();
                S->SessionState = CDoseSession.StateStop;
                if (replay == null && S->MagicMax->ConStates == 2) S->MagicMax->ConStates = 1;
            }
        }

        public void Release()
        {
            lock (Engine.Sync)
            {
                S->Results->Destroy();
                Native.Free(S->Results->Items);
                Native.Free(S->Results);
                Module1.CDataStore_DeleteData(S->DataStore_result->m_pData);
                Native.Free(S->DataStore_result);
                foreach (IntPtr p in retired) Native.Free((void*)p);
                retired.Clear();
            }
        }
    }

    /// <summary>Allocation of the native measurement results.</summary>
    internal static unsafe class Results
    {
        public static CMeasurementResult* New(int index)
        {
            CMeasurementResult* r = Native.Alloc<CMeasurementResult>();
            r->Index = index;
            r->ID = index + 1;
            r->ChannelSets = Native.AllocArray<TResultValueSet>(3 * CSessionProfile.MaxChannels);
            CPulseResult* pulses = &r->Pulses.AvgPulse;
            for (int i = 0; i < 10; i++) pulses[i].ChannelSets = Native.AllocArray<TResultValueSet>(2 * CSessionProfile.MaxChannels);
            CMeasurement* m = Native.Alloc<CMeasurement>();
            m->MeasurementIndex = index;
            m->PulseRawList = Native.Alloc<CPulseRawResultList>();
            m->FilterSections = Native.AllocArray<TDataSection>(1);
            r->RawMeasurement = m;
            return r;
        }

        public static void Destroy(CMeasurementResult* r)
        {
            CPulseResult* pulses = &r->Pulses.AvgPulse;
            for (int i = 0; i < 10; i++) Native.Free(pulses[i].ChannelSets);
            Native.Free(r->ChannelSets);
            DestroyMeasurement(r->RawMeasurement);
            Native.Free(r);
        }

        public static void DestroyMeasurement(CMeasurement* m)
        {
            Native.Free(m->PulseRawList->Sections);
            Native.Free(m->PulseRawList->Typical);
            Native.Free(m->PulseRawList);
            Native.Free(m->FilterSections);
            Native.Free(m->kVWave);
            Native.Free(m->VoltageWave);
            Native.Free(m);
        }
    }
}
