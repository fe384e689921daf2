// Stand-in for the meter's native engine (MagicMaxEngine): the unmanaged structs the CyriVan
// wrapper reads, with the fields it uses at the offsets its pointer arithmetic relies on.
// The device and its driver are not rebuilt; Device.cs and Session.cs simulate one meter behind these structs.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace MagicMaxEngine
{
    internal unsafe struct TFlashStorage { public int SectionCount; public int SectionID; public int SectionVersion; public int SectionSize; public byte* SectionData; }

    /// <summary>Device handle; the commands are in Device.cs.</summary>
    internal unsafe partial struct CMagicMax
    {
        public int ConStates;
        public TFlashStorage FlashStorage;
        public uint LastLowLevelError;
        public bool ThrowOnLowLevelError, BackCompDone;
        /// <summary>Background counts per second per channel, measured by CmdLowLevelBackComp.</summary>
        public fixed double Background[8];
    }

    /// <summary>Sensor record, 240 bytes; Ext holds the text and the ray qualities.</summary>
    [StructLayout(LayoutKind.Explicit, Size = 240)]
    internal unsafe struct CSensor
    {
        [FieldOffset(12)] public int ID;
        [FieldOffset(16)] public int BaseUnit;
        [FieldOffset(20)] public bool Active;
        [FieldOffset(24)] public int IconID;
        [FieldOffset(32)] public CSensorData* Ext;
        [FieldOffset(104)] public int StandardRayQualityIndex;
        [FieldOffset(108)] public int RayQualityIndex;
        [FieldOffset(112)] public int RayQualitiesCount;
        [FieldOffset(120)] public double LimitMeas;
        [FieldOffset(128)] public double LimitPulse;
        [FieldOffset(136)] public int LimitPulseWidth;
        [FieldOffset(144)] public double LimitTimeFilter;
        [FieldOffset(152)] public bool UseDisplayUnit;
        [FieldOffset(160)] public double DisplayUnitFactor;
        [FieldOffset(168)] public double DisplayUnitAdditive;
        [FieldOffset(184)] public double UserFactor;
        [FieldOffset(198)] public bool LegalUse;
        [FieldOffset(204)] public bool CheckValidRateRange;
        [FieldOffset(208)] public double ValidRateRangeStart;
        [FieldOffset(216)] public double ValidRateRangeEnd;
        [FieldOffset(224)] public bool IgnoreFirmwareBackComp;
        [FieldOffset(228)] public int SensorType;
        public const int MaxRayQualities = 16;
    }

    internal unsafe struct CSensorData
    {
        public fixed char Name[32];
        public fixed char Serial[32];
        public fixed char UserUnit[16];
        public fixed char DisplayUnit[16];
        public fixed double Factor[CSensor.MaxRayQualities];
        public fixed char Label[CSensor.MaxRayQualities * 32];
    }

    /// <summary>Module record, 240 bytes; the sensors follow in their own block.</summary>
    [StructLayout(LayoutKind.Explicit, Size = 240)]
    internal unsafe struct CModuleInfo
    {
        [FieldOffset(0)] public int Version;
        [FieldOffset(8)] public int ConfigID;
        [FieldOffset(12)] public int ModuleType;
        [FieldOffset(16)] public int InitState;
        [FieldOffset(28)] public int CalCount;
        [FieldOffset(32)] public int CalDay;
        [FieldOffset(36)] public int CalMonth;
        [FieldOffset(40)] public int CalYear;
        [FieldOffset(44)] public int ChannelCount;
        [FieldOffset(48)] public CSensor* Sensors;
        [FieldOffset(56)] public fixed char Name[28];
        /// <summary>kV per volt of the kV channels' top/bottom ratio (the meter's kV response).</summary>
        [FieldOffset(112)] public double KvResponse;
        [FieldOffset(120)] public int SensorCount;
        [FieldOffset(132)] public int SensorsOnModule;
        [FieldOffset(136)] public fixed char Serial[32];
        [FieldOffset(232)] public int AppMode;
        [FieldOffset(236)] public int InitialConfigVersion;
    }

    internal unsafe struct CKVParameters
    {
        public int itermax;
        public double thV, thxf, xfs, xfr, xmax, xmin, Vstart, Vmax, Vmin, Vsw, V1sw, xsw, Gain, TimeLimit, Percent1;
        public int PPVMethod;
        public bool EichFlag;
        public int ID, IconID, ModalityType;
        public bool StandardSet;
        public int AnodeID, FilterID, TubeID, InitialConfigVersion;
        public double kVPolynomFactorA, kVPolynomFactorB, kVPolynomFactorC, DoseCorrectionFactor;
        public int DoseCorrectionLevel, TriggerLevel;
        public double HvlCorrectionCoefficientA, HvlCorrectionCoefficientB, HvlCorrectionCoefficientC;
        /// <summary>Eight coefficient matrices of 8 x 8, in CoeffTypes order.</summary>
        public fixed double Coefficient[8 * 64];
        public fixed char Name[64];
        public fixed char Desc[128];

        public static char* GetName(CKVParameters* p) { return p->Name; }
        public static char* GetDesc(CKVParameters* p) { return p->Desc; }
        public static void SetName(CKVParameters* p, string name) { Native.SetString(p->Name, 64, name); }
        public static void SetDesc(CKVParameters* p, string desc) { Native.SetString(p->Desc, 128, desc); }
        public static CKVParameters* Clone(CKVParameters* p) { CKVParameters* c = Native.Alloc<CKVParameters>(); *c = *p; return c; }
        public static void Destroy(CKVParameters* p) { Native.Free(p); }
        /// <summary>A copy of the configuration's standard set (the first set when none is marked).</summary>
        public static CKVParameters* CreateStandardSet()
        {
            CKVParameters* c = Native.Alloc<CKVParameters>();
            if (!File.Exists(ConfigFile.DefaultPath)) return c;
            CConfigurationStore* store = ConfigFile.Parse(File.ReadAllBytes(ConfigFile.DefaultPath), ConfigFile.DefaultPath);
            CKVParameterList* list = store->pKVParams;
            for (int i = list->Count - 1; i >= 0; i--)
                if (list->Items[i].StandardSet || i == 0) { *c = list->Items[i]; if (c->StandardSet) break; }
            CConfigurationStore.Destroy(store);
            return c;
        }
    }

    internal unsafe struct CKVParameterList
    {
        public int Count;
        public CKVParameters* Items;
        public static void Destroy(CKVParameterList* p) { Native.Free(p->Items); Native.Free(p); }
    }

    internal unsafe struct CLinParameters
    {
        public bool Enabled;
        public uint MasterStartFrequency;
        public double MasterFactor;
        public static void Destroy(CLinParameters* p) { Native.Free(p); }
    }

    internal unsafe struct CSessionProfile
    {
        public int ProfileID, IconID, TimePostFilterMethod, TriggerChIndex, Intervall, ChannelCount, MaxStoreTime;
        public int DividentChIndex, DivisorChIndex, SensorChoiceCount, RateBaseTime, kVProfileID, InitialConfigVersion;
        public bool Active, UseLinearizer, UseTimePostFilter, UsePulseTrigger, UseAutoStoreReset, UseQuotient, UsePostKV;
        public bool UseOnlineKV, AskForRayQualityChoice, UseBackgroundCompensation, UseSensorUserFactors, UseSensorThresholds, StandardProfile;
        public double LimitMeas, TimePostFilterThreshold;
        public const int MaxChannels = 8;
        public fixed int ChannelType[MaxChannels];
        public fixed int SensorAssignment[MaxChannels];
        public fixed int RayQualityIndex[MaxChannels];
        public fixed char Name[64];
        public fixed char Desc[128];

        public static CSessionProfile* Create() { return Native.Alloc<CSessionProfile>(); }
        public static void Destroy(CSessionProfile* p) { Native.Free(p); }
        public static CSessionProfile* Clone(CSessionProfile* p) { CSessionProfile* c = Create(); *c = *p; return c; }
        public static char* GetName(CSessionProfile* p) { return p->Name; }
        public static char* GetDesc(CSessionProfile* p) { return p->Desc; }
        public static int GetChannelType(CSessionProfile* p, int channel)
        {
            if (channel < 0 || channel >= MaxChannels) throw new ArgumentOutOfRangeException("channel");
            return p->ChannelType[channel];
        }
    }

    internal unsafe struct CSessionProfiles
    {
        public int Count;
        public CSessionProfile* Items;
        public fixed char Name[64];
        public fixed char Desc[128];

        public static CSessionProfiles* Create() { return Native.Alloc<CSessionProfiles>(); }
        public static void Destroy(CSessionProfiles* p) { DeleteAllProfiles(p); Native.Free(p); }
        public static void DeleteAllProfiles(CSessionProfiles* p) { Native.Free(p->Items); p->Items = null; p->Count = 0; }
        public static char* GetName(CSessionProfiles* p) { return p->Name; }
        public static char* GetDesc(CSessionProfiles* p) { return p->Desc; }
        /// <summary>The profiles of the stand-in's own configuration file.</summary>
        public static CSessionProfiles* CreateSimProfiles()
        {
            CConfigurationStore* store = ConfigFile.Parse(File.ReadAllBytes(ConfigFile.DefaultPath), ConfigFile.DefaultPath);
            CSessionProfiles* profiles = Copy(store->pProfiles);
            CConfigurationStore.Destroy(store);
            return profiles;
        }
        public static CSessionProfiles* Copy(CSessionProfiles* src)
        {
            CSessionProfiles* c = Create();
            *c = *src;
            c->Items = Native.AllocArray<CSessionProfile>(src->Count);
            for (int i = 0; i < src->Count; i++) c->Items[i] = src->Items[i];
            return c;
        }
    }

    internal unsafe struct CConfigurationStore
    {
        public CModuleInfo* pModule;
        public CKVParameterList* pKVParams;
        public CLinParameters* pLinParams;
        public CSessionProfiles* pProfiles;
        public ushort CRC;
        public fixed char FileName[260];

        public static CConfigurationStore* Create() { return Native.Alloc<CConfigurationStore>(); }
        public static void Destroy(CConfigurationStore* p)
        {
            if (p->pModule != null) { Module1.CModuleInfo_Destruct(p->pModule); Module1.delete(p->pModule); }
            if (p->pKVParams != null) CKVParameterList.Destroy(p->pKVParams);
            if (p->pLinParams != null) CLinParameters.Destroy(p->pLinParams);
            if (p->pProfiles != null) CSessionProfiles.Destroy(p->pProfiles);
            Native.Free(p);
        }
        public static char* GetCurrentFilename(CConfigurationStore* p) { return p->FileName; }
        public static void SetModuleInfo(CConfigurationStore* p, CModuleInfo* module)
        {
            CModuleInfo* copy = Module1.CModuleInfo_CloneWithoutSensors(module);
            Module1.CopySensors(copy, module);
            if (p->pModule != null) { Module1.CModuleInfo_Destruct(p->pModule); Module1.delete(p->pModule); }
            p->pModule = copy;
        }
        public static void SetSessionProfile(CConfigurationStore* p, CSessionProfiles* profiles)
        {
            CSessionProfiles* copy = CSessionProfiles.Copy(profiles);
            if (p->pProfiles != null) CSessionProfiles.Destroy(p->pProfiles);
            p->pProfiles = copy;
        }
        public static CConfigurationStore* LoadFile(string file) { return ConfigFile.Parse(File.ReadAllBytes(file), Path.GetFullPath(file)); }
        public static CConfigurationStore* LoadStream(Stream stream)
        {
            MemoryStream ms = new MemoryStream();
            stream.CopyTo(ms);
            return ConfigFile.Parse(ms.ToArray(), "");
        }
    }

    internal struct TValueSet { public uint RawValue, RawFiltered, RawFinal; public double FinalValue; }
    internal struct TDblValueSet { public double RawValue, RawFiltered, RawFinal, FinalValue; }
    internal struct TDataSection { public int StartIndex, StopIndex, StartTime; }

    internal unsafe struct TResultValueSet
    {
        public double BaseUnitValue, DisplayUnitValue, DisplayValue;
        public int DisplayValueExponent, CountValue, DecimalDigitCount, RangeValidity;
        public bool DisplayValueChanged, DisplayUnitChanged, Changed, Active;
        public fixed char StrDisplayValue[32];
        public fixed char StrDisplayUnit[16];
    }

    internal unsafe struct TResultSimpleSet
    {
        public int Value;
        public bool Changed, Active;
        public fixed char StrDisplayValue[32];
    }

    internal unsafe struct CPulseResult
    {
        public int PulseIndex;
        public TResultValueSet Pause, PulseRate, Width;
        /// <summary>Dose and dose rate per channel, 2 * MaxChannels sets.</summary>
        public TResultValueSet* ChannelSets;
    }

    internal struct TPulses
    {
        public CPulseResult AvgPulse, TypicalPulse, MinWidthPulse, MaxWidthPulse, MinDosePulse, MaxDosePulse;
        public CPulseResult MinWidthTypicalPulse, MaxWidthTypicalPulse, MinDoseTypicalPulse, MaxDoseTypicalPulse;
    }

    internal unsafe struct CPulseRawResultList
    {
        public bool IsAnalyzed, IsPulsed, IsFirstPulseNormal, IsLastPulseNormal;
        public int SectionCount, TypicalSectionCount, TotalSamplesInDutyCycles, Capacity;
        public TDataSection* Sections;
        public bool* Typical;
    }

    /// <summary>Raw measurement. The wave converters read offsets 9, 12, 16, 20, 645, 648, 656, 660.</summary>
    [StructLayout(LayoutKind.Explicit, Size = 664)]
    internal unsafe struct CMeasurement
    {
        [FieldOffset(0)] public int MeasurementIndex;
        [FieldOffset(4)] public bool MeasInProgress;
        [FieldOffset(9)] public bool ValidWaveLink;
        [FieldOffset(12)] public int StartIndex;
        [FieldOffset(16)] public int StopIndex;
        [FieldOffset(20)] public int CurrentIndex;
        [FieldOffset(24)] public uint TimeStampStart;
        [FieldOffset(28)] public uint TimeStampStartTick;
        [FieldOffset(32)] public double TotalFiltration;
        [FieldOffset(40)] public int FilterSectionCount;
        [FieldOffset(44)] public bool TimePostFilterOverflow;
        [FieldOffset(45)] public bool PacketOverflow;
        [FieldOffset(46)] public bool ChannelOverflow;
        [FieldOffset(47)] public bool DataStoreOverflow;
        [FieldOffset(48)] public bool GapError;
        [FieldOffset(49)] public bool PostFiltered;
        [FieldOffset(50)] public bool ValidkVValues;
        [FieldOffset(51)] public bool ValidCorrectedDoseWave;
        [FieldOffset(52)] public bool kVOutOfRangeWarning;
        [FieldOffset(53)] public bool FiltrationOutOfRange;
        [FieldOffset(54)] public bool PulsingError;
        [FieldOffset(56)] public int GapLines;
        /// <summary>Exposure time (read by Measurement.Duration).</summary>
        [FieldOffset(64)] public TValueSet kV;
        [FieldOffset(88)] public TValueSet AvekV;
        [FieldOffset(112)] public TValueSet kVp;
        [FieldOffset(136)] public TValueSet HVL;
        [FieldOffset(160)] public int TriggerMode;
        [FieldOffset(168)] public CPulseRawResultList* PulseRawList;
        [FieldOffset(176)] public double DoseCorrectionFactor;
        [FieldOffset(184)] public int AnodeID;
        [FieldOffset(188)] public int FilterID;
        [FieldOffset(192)] public int TubeID;
        [FieldOffset(196)] public int kVParametersID;
        [FieldOffset(200)] public int CorrectedDoseLength;
        [FieldOffset(208)] public fixed double HighLevelBackgroundRatePerSample[8];
        [FieldOffset(272)] public float* kVWave;
        [FieldOffset(280)] public float* VoltageWave;
        [FieldOffset(288)] public TDataSection* FilterSections;
        [FieldOffset(296)] public int WaveCapacity;
        [FieldOffset(645)] public bool ValidkVWave;
        [FieldOffset(648)] public int kVWaveLength;
        [FieldOffset(656)] public bool ValidVoltageWave;
        [FieldOffset(660)] public int VoltageWaveLength;

        public void UnReferenceWaveLinks() { ValidWaveLink = false; }
        public bool GetPulsingErrors() { return PulsingError; }
    }

    internal unsafe struct CMeasurementResult
    {
        public bool Completed, IsCorrected, BackgroundCompensated, ValidkVValues, IsMammoMeasurement, IsPulsed;
        public int Index, ID;
        public uint TimeStampStart, UpdateCount;
        public long StartFileTime;
        public TResultValueSet FilteredkV, DoseRatio, AvekV, HVL, kVp, kVpp, Filtration, CorrectedDose, CorrectedRate;
        public TResultSimpleSet PulseCount, TypicalPulseCount;
        public CMeasurement* RawMeasurement;
        public double CorrectionFactor, ManualDoseCorrectionFactor;
        public TPulses Pulses;
        /// <summary>Final dose, final dose rate and display rate per channel, 3 * MaxChannels sets.</summary>
        public TResultValueSet* ChannelSets;
    }

    internal unsafe struct CMeasurementResultList
    {
        public int Count, Capacity, RequestState, CurrentIndex;
        public int SeenIndex;
        public uint SeenUpdateCount;
        public bool SeenCompleted;
        public CMeasurementResult** Items;

        public void Destroy()
        {
            for (int i = 0; i < Count; i++) Results.Destroy(Items[i]);
            Count = 0;
        }

        /// <summary>Compares the newest result with the one seen by the previous call.</summary>
        public static int Update(CMeasurementResultList* l)
        {
            lock (Engine.Sync)
            {
                l->CurrentIndex = l->Count - 1;
                if (l->Count == 0) return l->RequestState = 0;
                CMeasurementResult* r = l->Items[l->Count - 1];
                int state;
                if (r->Index != l->SeenIndex) state = 1;                           // ReqNew
                else if (r->Completed && !l->SeenCompleted) state = 3;             // ReqDidClose
                else if (r->Completed) state = 4;                                  // ReqClosed
                else state = r->UpdateCount != l->SeenUpdateCount ? 2 : 0;         // ReqCurrent / ReqNone
                l->SeenIndex = r->Index;
                l->SeenUpdateCount = r->UpdateCount;
                l->SeenCompleted = r->Completed;
                return l->RequestState = state;
            }
        }

        public static CMeasurementResult* GetAt(CMeasurementResultList* l, int index)
        {
            if (index < 0 || index >= l->Count) throw new ArgumentOutOfRangeException("index");
            return l->Items[index];
        }
    }

    internal unsafe struct CMeasurementList
    {
        public int Count;
        public CMeasurement** Items;
        public void DeleteAll()
        {
            for (int i = 0; i < Count; i++) Results.DestroyMeasurement(Items[i]);
            Count = 0;
        }
    }

    internal unsafe struct CDataStore
    {
        public int m_MaxValues, m_MaxPoints, m_LineIndex, m_ChannelCount, m_IntervalMs;
        public uint* m_pData;
    }

    /// <summary>Dose session; the simulation and its commands are in Session.cs.</summary>
    internal unsafe partial struct CDoseSession
    {
        public int SessionState, TriggerMode, MeasRingTimeSpan, LoopState, RestartCount, TriggerLevel, OverrideTriggerLevel;
        public uint LoopErrorCode, SessionLinTable, RateCalculationBase, TimePostFilter, DebugFlags;
        public bool BackCompEnabled, DoseCorrectionActive, EnableTimeFilterOnPulsedMeasurements, EnableDynamicBCTrigger;
        public float MaxMeasurementEndPendingTime;
        public CDataStore* DataStore_result;
        public CMeasurementResultList* Results;
        public CMagicMax* MagicMax;
        public CSessionProfile Profile;
        public CKVParameters KVSet;
        public fixed double ConversionFactor[CSessionProfile.MaxChannels];
    }

    internal struct CDoseSessionHealth { public int HealthState; public int TransmissionQuality; }

    internal struct TRawErrorState { public uint CRCErrCount, SkipErrCount, SkipByteCount, GapLineCount, GapBlockCount, GapBlockMaxSize, BlockCount; }

    internal unsafe struct TSensorInfos
    {
        public fixed char Text[8 * 64];
        public char* this[int i] { get { fixed (char* p = Text) return p + i * 64; } }
    }

    internal unsafe struct TDebugRawDumpExtended
    {
        public int ModuleType, ModuleVersionMajor, ModuleVersionMinor;
        public fixed char SetManufacturer[64];
        public fixed char SetType[64];
        public fixed char SetLocation[64];
        public fixed char SettingkV[32];
        public fixed char SettingmA[32];
        public fixed char SettingTime[32];
        public fixed char SettingFDA[32];
        public fixed char Comments[256];
        public fixed double TickBackground[8];
        public TSensorInfos SensorInfo;
    }

    /// <summary>Native heap helpers: zeroed blocks and fixed-size strings.</summary>
    internal static unsafe class Native
    {
        public static T* Alloc<T>() where T : unmanaged { return (T*)Module1.@new((uint)sizeof(T)); }
        public static T* AllocArray<T>(int n) where T : unmanaged { return (T*)Module1.@new((uint)(sizeof(T) * Math.Max(n, 1))); }
        public static void Free(void* p) { Module1.delete(p); }
        public static void SetString(char* dst, int capacity, string s)
        {
            s = s ?? "";
            int n = Math.Min(s.Length, capacity - 1);
            for (int i = 0; i < n; i++) dst[i] = s[i];
            dst[n] = '\0';
        }
    }
}
