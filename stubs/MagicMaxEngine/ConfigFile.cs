// Stand-in for the meter's native engine: reads the simulated meter's flash configuration from a
// plain text file (format below) into the native configuration structs.
//
// Format: '#' starts a comment; "[section]" starts a record; "key = value" lines fill it. Sections
// [module] (once), [sensor], [kv], [lin] (once) and [profile] may repeat. Lists are separated by
// spaces; a sensor's "rayqualities" are "label:factor" pairs separated by ';'. Keys are listed in
// MagicMax.cfg next to this file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;

namespace MagicMaxEngine
{
    internal static unsafe class ConfigFile
    {
        /// <summary>MAGICMAX_CONFIG, else MagicMax.cfg beside the assembly.</summary>
        public static string DefaultPath
        {
            get
            {
                string env = Environment.GetEnvironmentVariable("MAGICMAX_CONFIG");
                if (!string.IsNullOrEmpty(env)) return env;
                return Path.Combine(Path.GetDirectoryName(typeof(ConfigFile).Assembly.Location), "MagicMax.cfg");
            }
        }

        internal sealed class Section
        {
            public string Name;
            public Dictionary<string, string> Keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public string S(string key, string def = "") { string v; return Keys.TryGetValue(key, out v) ? v : def; }
            public double D(string key, double def = 0) { string v = S(key, null); return v == null ? def : double.Parse(v, CultureInfo.InvariantCulture); }
            public int I(string key, int def = 0) { return (int)D(key, def); }
            public bool B(string key, bool def = false) { return I(key, def ? 1 : 0) != 0; }
            public double[] List(string key)
            {
                string v = S(key);
                if (v.Length == 0) return new double[0];
                return Array.ConvertAll(v.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries), x => double.Parse(x, CultureInfo.InvariantCulture));
            }
        }

        public static List<Section> Read(byte[] data)
        {
            List<Section> sections = new List<Section>();
            Section cur = null;
            foreach (string raw in Encoding.UTF8.GetString(data).Split('\n'))
            {
                string line = raw.Split('#')[0].Trim();
                if (line.Length == 0) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    cur = new Section { Name = line.Substring(1, line.Length - 2).Trim().ToLowerInvariant() };
                    sections.Add(cur);
                    continue;
                }
                int eq = line.IndexOf('=');
                if (cur == null || eq < 0) throw new FormatException("configuration line not understood: " + line);
                cur.Keys[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
            return sections;
        }

        public static Section Find(List<Section> sections, string name)
        {
            return sections.Find(s => s.Name == name) ?? new Section { Name = name };
        }

        /// <summary>Builds a configuration store; null when the data holds no [module] section.</summary>
        public static CConfigurationStore* Parse(byte[] data, string fileName)
        {
            List<Section> sections = Read(data);
            if (!sections.Exists(s => s.Name == "module")) return null;
            CConfigurationStore* store = CConfigurationStore.Create();
            Native.SetString(store->FileName, 260, fileName);
            store->CRC = Crc16(data);

            Section m = Find(sections, "module");
            CModuleInfo* mi = Module1.CModuleInfo_Construct((CModuleInfo*)Module1.@new((uint)sizeof(CModuleInfo)));
            mi->Version = m.I("version");
            mi->ConfigID = m.I("configid");
            mi->ModuleType = m.I("type");
            mi->InitState = m.I("initstate");
            mi->CalCount = m.I("calcount");
            DateTime cal;
            if (DateTime.TryParseExact(m.S("caldate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out cal))
            {
                mi->CalYear = cal.Year; mi->CalMonth = cal.Month; mi->CalDay = cal.Day;
            }
            mi->ChannelCount = m.I("channels");
            mi->AppMode = m.I("appmode");
            mi->KvResponse = m.D("kvresponse", 10);
            mi->InitialConfigVersion = m.I("initialconfigversion");
            Native.SetString(mi->Name, 28, m.S("name"));
            Native.SetString(mi->Serial, 32, m.S("serial"));
            List<Section> sensors = sections.FindAll(s => s.Name == "sensor");
            mi->Sensors = Native.AllocArray<CSensor>(sensors.Count);
            mi->SensorCount = mi->SensorsOnModule = sensors.Count;
            for (int i = 0; i < sensors.Count; i++) ReadSensor(sensors[i], Module1.CSensor_Construct(&mi->Sensors[i]));
            store->pModule = mi;

            List<Section> kvs = sections.FindAll(s => s.Name == "kv");
            store->pKVParams = Native.Alloc<CKVParameterList>();
            store->pKVParams->Items = Native.AllocArray<CKVParameters>(kvs.Count);
            store->pKVParams->Count = kvs.Count;
            for (int i = 0; i < kvs.Count; i++) ReadKV(kvs[i], &store->pKVParams->Items[i]);

            if (sections.Exists(s => s.Name == "lin"))
            {
                Section l = Find(sections, "lin");
                store->pLinParams = Native.Alloc<CLinParameters>();
                store->pLinParams->Enabled = l.B("enabled");
                store->pLinParams->MasterStartFrequency = (uint)l.I("masterstartfrequency");
                store->pLinParams->MasterFactor = l.D("masterfactor", 1);
            }

            List<Section> profiles = sections.FindAll(s => s.Name == "profile");
            store->pProfiles = CSessionProfiles.Create();
            Native.SetString(store->pProfiles->Name, 64, m.S("profiles"));
            store->pProfiles->Items = Native.AllocArray<CSessionProfile>(profiles.Count);
            store->pProfiles->Count = profiles.Count;
            for (int i = 0; i < profiles.Count; i++) ReadProfile(profiles[i], &store->pProfiles->Items[i]);
            return store;
        }

        static void ReadSensor(Section s, CSensor* p)
        {
            p->ID = s.I("id");
            p->BaseUnit = s.I("baseunit");
            p->Active = s.B("active", true);
            p->IconID = s.I("icon");
            p->SensorType = s.I("type");
            p->LimitMeas = s.D("limitmeas");
            p->LimitPulse = s.D("limitpulse");
            p->LimitPulseWidth = s.I("limitpulsewidth");
            p->LimitTimeFilter = s.D("limittimefilter");
            p->UseDisplayUnit = s.B("usedisplayunit");
            p->DisplayUnitFactor = s.D("displayfactor", 1);
            p->DisplayUnitAdditive = s.D("displayadditive");
            p->UserFactor = s.D("userfactor", 1);
            p->LegalUse = s.B("legaluse");
            p->CheckValidRateRange = s.B("checkvalidraterange");
            double[] range = s.List("validraterange");
            if (range.Length == 2) { p->ValidRateRangeStart = range[0]; p->ValidRateRangeEnd = range[1]; }
            p->IgnoreFirmwareBackComp = s.B("ignorebackcomp");
            Native.SetString(p->Ext->Name, 32, s.S("name"));
            Native.SetString(p->Ext->Serial, 32, s.S("serial"));
            Native.SetString(p->Ext->UserUnit, 16, s.S("userunit"));
            Native.SetString(p->Ext->DisplayUnit, 16, s.S("displayunit"));
            string[] rqs = s.S("rayqualities").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            p->RayQualitiesCount = Math.Min(rqs.Length, CSensor.MaxRayQualities);
            for (int i = 0; i < p->RayQualitiesCount; i++)
            {
                string[] lf = rqs[i].Split(':');
                Native.SetString(p->Ext->Label + i * 32, 32, lf[0].Trim());
                p->Ext->Factor[i] = double.Parse(lf[1], CultureInfo.InvariantCulture);
            }
            p->StandardRayQualityIndex = s.I("standard");
            p->RayQualityIndex = s.I("rayquality", p->StandardRayQualityIndex);
        }

        static void ReadKV(Section s, CKVParameters* p)
        {
            p->ID = s.I("id");
            p->IconID = s.I("icon");
            p->ModalityType = s.I("modality");
            p->StandardSet = s.B("standard");
            p->AnodeID = s.I("anode");
            p->FilterID = s.I("filter");
            p->TubeID = s.I("tube");
            p->InitialConfigVersion = s.I("initialconfigversion");
            p->Gain = s.D("gain", 10);
            p->itermax = s.I("itermax", 20);
            p->Vmin = s.D("vmin"); p->Vmax = s.D("vmax");
            p->TimeLimit = s.D("timelimit"); p->Percent1 = s.D("percent1");
            p->PPVMethod = s.I("ppvmethod");
            p->EichFlag = s.B("eich");
            double[] poly = s.List("polynom");
            if (poly.Length == 3) { p->kVPolynomFactorA = poly[0]; p->kVPolynomFactorB = poly[1]; p->kVPolynomFactorC = poly[2]; }
            double[] hvl = s.List("hvl");
            if (hvl.Length == 3) { p->HvlCorrectionCoefficientA = hvl[0]; p->HvlCorrectionCoefficientB = hvl[1]; p->HvlCorrectionCoefficientC = hvl[2]; }
            string[] names = { "a1", "a2", "b1", "b2", "a3", "ad", "e", "dd" };
            for (int m = 0; m < 8; m++)
            {
                string[] rows = s.S(names[m]).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                for (int r = 0; r < rows.Length && r < 8; r++)
                {
                    double[] row = new Section { Keys = { { "row", rows[r] } } }.List("row");
                    for (int c = 0; c < row.Length && c < 8; c++) p->Coefficient[m * 64 + r * 8 + c] = row[c];
                }
            }
            p->DoseCorrectionFactor = s.D("dosecorrection", 1);
            p->DoseCorrectionLevel = s.I("dosecorrectionlevel");
            p->TriggerLevel = s.I("triggerlevel");
            Native.SetString(p->Name, 64, s.S("name"));
            Native.SetString(p->Desc, 128, s.S("description"));
        }

        static void ReadProfile(Section s, CSessionProfile* p)
        {
            p->ProfileID = s.I("id");
            p->IconID = s.I("icon");
            p->Active = s.B("active", true);
            p->StandardProfile = s.B("standard");
            p->UsePostKV = s.B("usepostkv");
            p->UseOnlineKV = s.B("useonlinekv");
            p->UseQuotient = s.B("usequotient");
            p->UseLinearizer = s.B("uselinearizer");
            p->UsePulseTrigger = s.B("usepulsetrigger");
            p->UseTimePostFilter = s.B("usetimepostfilter");
            p->UseBackgroundCompensation = s.B("usebackgroundcompensation");
            p->UseAutoStoreReset = s.B("useautostorereset");
            p->UseSensorUserFactors = s.B("usesensoruserfactors");
            p->UseSensorThresholds = s.B("usesensorthresholds");
            p->AskForRayQualityChoice = s.B("askforrayqualitychoice");
            p->TimePostFilterMethod = s.I("timepostfiltermethod");
            p->TimePostFilterThreshold = s.D("timepostfilterthreshold", 0.1);
            p->TriggerChIndex = s.I("triggerchannel");
            p->Intervall = s.I("intervall", 125);
            p->MaxStoreTime = s.I("maxstoretime", 60);
            p->DividentChIndex = s.I("dividentchannel");
            p->DivisorChIndex = s.I("divisorchannel");
            p->SensorChoiceCount = s.I("sensorchoicecount");
            p->RateBaseTime = s.I("ratebasetime");
            p->kVProfileID = s.I("kvprofile");
            p->InitialConfigVersion = s.I("initialconfigversion");
            p->LimitMeas = s.D("limitmeas");
            double[] types = s.List("channeltypes"), sensors = s.List("sensors"), rqs = s.List("rayqualities");
            p->ChannelCount = Math.Min(s.I("channels", types.Length), CSessionProfile.MaxChannels);
            for (int i = 0; i < CSessionProfile.MaxChannels; i++)
            {
                if (i < types.Length) p->ChannelType[i] = (int)types[i];
                if (i < sensors.Length) p->SensorAssignment[i] = (int)sensors[i];
                if (i < rqs.Length) p->RayQualityIndex[i] = (int)rqs[i];
            }
            Native.SetString(p->Name, 64, s.S("name"));
            Native.SetString(p->Desc, 128, s.S("description"));
        }

        /// <summary>CRC-16/CCITT of the configuration bytes.</summary>
        public static ushort Crc16(byte[] data)
        {
            ushort crc = 0xFFFF;
            foreach (byte b in data)
            {
                crc ^= (ushort)(b << 8);
                for (int i = 0; i < 8; i++) crc = (ushort)((crc & 0x8000) != 0 ? (crc << 1) ^ 0x1021 : crc << 1);
            }
            return crc;
        }
    }
}
