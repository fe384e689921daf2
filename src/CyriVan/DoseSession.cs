using System;
using System.Runtime.InteropServices;
using System.Diagnostics;

namespace CyriVan
{
  /// <summary>
  /// class to control a dose session and to receive data
  /// </summary>
  public partial class DoseSession : IDisposable
  {
    /// <summary>
    /// This pointer is null after Dispose or finalization, and every property dereferences it
    /// without a check, so none may be used after disposal.
    /// </summary>
    unsafe internal CDoseSession* pNative;
    /// <summary>
    /// Only when this flag is true does disposal call CDoseSession_Destroy and delete.
    /// </summary>
    internal bool OwnCreate;

    /// <summary>
    /// This wrapper never owns the native session, so disposing it only drops the pointer and
    /// leaves the native object alive.
    /// </summary>
    internal unsafe DoseSession(CDoseSession* _pNative)
    {
      OwnCreate = false;
      pNative = _pNative;
    }
    /// <summary>
    /// internal destruct
    /// </summary>
    private unsafe void DestructDose()
    {
      // A session that is not owned is never destroyed here.
      if (OwnCreate)
      {
        CDoseSession* pDose = pNative;
        if (pDose != null)
        {
          // Destroy runs before delete so the native object releases its resources while its
          // memory is still valid.
          Module1.CDoseSession_Destroy(pDose);
          Module1.delete(pDose);
        }
      }
      // The pointer is nulled on every path, so a second call finds null and frees nothing.
      pNative = null;
    }
    /// <summary>
    /// SessionState  (get only)
    /// </summary>
    public unsafe SessionStates SessionState { get { return (SessionStates)pNative->SessionState; } }
    /// <summary>
    /// TriggerMode
    /// </summary>
    public unsafe Measurement.TriggerModes TriggerMode { get { return (Measurement.TriggerModes)pNative->TriggerMode; } set { CDoseSession.SetTriggerMode(pNative, (int)value); } }
    /// <summary>
    /// BackCompEnabled
    /// </summary>
    public unsafe bool BackCompEnabled { get { return pNative->BackCompEnabled; } }
    /// <summary>
    /// SessionDataStore  (get only)
    /// </summary>
    public unsafe DataStore SessionDataStore { get { return new DataStore(pNative->DataStore_result); } }
    /// <summary>
    /// MeasRingTimeSpan
    /// </summary>
    public unsafe int MeasRingTimeSpan { get { return pNative->MeasRingTimeSpan; } set { pNative->MeasRingTimeSpan = value; } }
    /// <summary>
    /// LoopState
    /// </summary>
    public unsafe LoopStates LoopState { get { return (LoopStates)pNative->LoopState; } }
    /// <summary>
    /// RestartCount
    /// </summary>
    public unsafe int RestartCount { get { return pNative->RestartCount; } }
    /// <summary>
    /// LoopErrorCode
    /// </summary>
    public unsafe LoopErrorCodes LoopErrorCode { get { return (LoopErrorCodes)pNative->LoopErrorCode; } }
    /// <summary>
    /// LinearizationActive
    /// </summary>
    public unsafe bool LinearizationActive
    {
      set
      {
        uint SessionLinTable = pNative->SessionLinTable;
        // A zero handle means the session has no linearization table, and then the value is
        // silently ignored. There is no getter.
        if (SessionLinTable != 0U)
          Module1.CLinearizationTable_SetActive(SessionLinTable, value);
      }
    }
    /// <summary>
    /// ApplicationPriorityClass
    /// </summary>
    public unsafe PriorityClasses ApplicationPriorityClass
    {
      set
      {
        // This changes the priority of the whole process, not just this session. The enum values
        // are passed straight through as Win32 priority class flags. GetCurrentProcess returns a
        // pseudo-handle, so nothing needs to be closed.
        Module1.SetPriorityClass(Module1.GetCurrentProcess(), (uint)value);
      }
    }
    /// <summary>
    /// DoseCorrectionActive
    /// </summary>
    public unsafe bool DoseCorrectionActive
    {
      get { return pNative->DoseCorrectionActive; }
      set { pNative->DoseCorrectionActive = value; }
    }
    /// <summary>
    /// RateCalculationBase
    /// </summary>
    public unsafe RateCalculationBases RateCalculationBase
    {
      // The native value is cast without a range check. A value outside the enum gives an unnamed
      // RateCalculationBases value, not an exception.
      get { return (RateCalculationBases)pNative->RateCalculationBase; }
      // The enum is passed through as its raw uint value, so the native side must read 0 as
      // trigger dose and 1 as time-filtered dose.
      set { pNative->RateCalculationBase = (uint)value; }
    }
    /// <summary>
    /// EnableTimeFilterOnPulsedMeasurements
    /// </summary>
    public unsafe bool EnableTimeFilterOnPulsedMeasurements
    {
      get { return pNative->EnableTimeFilterOnPulsedMeasurements; }
      set { pNative->EnableTimeFilterOnPulsedMeasurements = value; }
    }
    /// <summary>
    /// TimePostFilter
    /// </summary>
    public unsafe TimePostFilters TimePostFilter
    {
      // The native value is cast without validation.
      get { return (TimePostFilters)pNative->TimePostFilter; }
      set { pNative->TimePostFilter = (uint)value; }
    }
    /// <summary>
    /// MaxMeasurementEndPendingTime
    /// </summary>
    public unsafe float MaxMeasurementEndPendingTime
    {
      get
      {
        return pNative->MaxMeasurementEndPendingTime;
      }
      set { pNative->MaxMeasurementEndPendingTime = value; }
    }
    /// <summary>
    /// EnableDynamicBCTrigger
    /// </summary>
    public unsafe bool EnableDynamicBCTrigger
    {
      get { return pNative->EnableDynamicBCTrigger; }
      set { pNative->EnableDynamicBCTrigger = value; }
    }
    /// <summary>
    /// session states
    /// </summary>
    public enum SessionStates
    {
      /// <summary>
      /// Init
      /// </summary>
      SessionInit = 0,
      /// <summary>
      /// stop the session, if running
      /// </summary>
      SessionStop = 1,
      /// <summary>
      /// session is running
      /// </summary>
      SessionRun = 2,
      /// <summary>
      /// session is on hold
      /// </summary>
      SessionPaused = 3
    };
    /// <summary>
    /// DIODDAC loop states
    /// </summary>
    public enum LoopStates
    {
      /// <summary>
      /// loop is inactive
      /// </summary>
      LoopInactive = 0,
      /// <summary>
      /// loop is active
      /// </summary>
      LoopActive
    };
    /// <summary>
    /// measurement states
    /// </summary>
    public enum MeasurementStates
    {
      /// <summary>
      /// StateNone
      /// </summary>
      StateNone = 0,
      /// <summary>
      /// StateNew
      /// </summary>
      StateNew = 1,
      /// <summary>
      /// StateActive
      /// </summary>
      StateActive = 2,
      /// <summary>
      /// StateEndPending
      /// </summary>
      StateEndPending = 3,
      /// <summary>
      /// StateEnd
      /// </summary>
      StateEnd = 4
    };
    /// <summary>
    /// DIODDAC loop error codes
    /// </summary>
    public enum LoopErrorCodes : uint
    {
      /// <summary>
      /// no errors
      /// </summary>
      LoopReturnOK,
      /// <summary>
      /// welcome
      /// </summary>
      LoopReturnEntry,
      /// <summary>
      /// welcome with error
      /// </summary>
      LoopReturnNoEntry,
      /// <summary>
      /// timebase error
      /// </summary>
      LoopReturnTimeBaseError,
      /// <summary>
      /// high speed protocol erro
      /// </summary>
      LoopReturnHighspeedCmdError,
      /// <summary>
      /// read error
      /// </summary>
      LoopReturnReadError,
      /// <summary>
      /// analyze loop error
      /// </summary>
      LoopReturnAnalyzeError,
      /// <summary>
      /// 32bit overlow error
      /// </summary>
      LoopReturn32BitOverflow,
      /// <summary>
      /// negative ringsum error
      /// </summary>
      LoopReturnNegativeRingSum,
      /// <summary>
      /// datastore overflow error
      /// </summary>
      LoopReturnDataStoreOverflow,
      /// <summary>
      /// start or stopindex error
      /// </summary>
      LoopReturnStartStopIndexError,
      /// <summary>
      /// caught exception
      /// </summary>
      LoopReturnCaughtCError,
      /// <summary>
      /// caught exception
      /// </summary>
      LoopReturnCaughtException
    };
    /// <summary>
    /// process priority class
    /// </summary>
    public enum PriorityClasses : uint
    {
      /// <summary>
      /// normal
      /// </summary>
      NormalPriorityClass = 0x00000020,
      /// <summary>
      /// above normal
      /// </summary>
      AboveNormalPriorityClass = 0x00008000,
      /// <summary>
      /// high priority
      /// </summary>
      HighPriortyClass = 0x00000080
    };

    /// <summary>
    /// Choose the base for the rate calculations
    /// </summary>
    public enum RateCalculationBases : uint
    {
      /// <summary>
      /// BaseTriggerDose
      /// </summary>
      BaseTriggerDose,
      /// <summary>
      /// BaseTimeFilteredDose
      /// </summary>
      BaseTimeFilteredDose
    };

    /// <summary>
    /// Post filters
    /// </summary>
    public enum TimePostFilters : uint
    {
      /// <summary>
      /// TimePostFilterDose
      /// </summary>
      TimePostFilterDose,
      /// <summary>
      /// TimePostFilterkV
      /// </summary>
      TimePostFilterkV
    };

    /// <summary>
    /// Debug flags
    /// </summary>
    public enum SessionDebugFlags : uint
    {
      /// <summary>
      /// NoFlags
      /// </summary>
      NoFlags,
      /// <summary>
      /// LinFilterTable
      /// </summary>
      LinFilterTable
    };
    /// <summary>
    /// raw error state informations
    /// </summary>
    public class RawErrorState
    {
      /// <summary>
      /// checksum errors
      /// </summary>
      public uint CRCErrCount;
      /// <summary>
      /// skip errors
      /// </summary>
      public uint SkipErrCount;
      /// <summary>
      /// total amout of skipped bytes
      /// </summary>
      public uint SkipByteCount;
      /// <summary>
      /// amount of missing lines
      /// </summary>
      public uint GapLineCount;
      /// <summary>
      /// amount of missing lines blocks
      /// </summary>
      public uint GapBlockCount;
      /// <summary>
      /// maximum missing lines found in one block
      /// </summary>
      public uint GapBlockMaxSize;
      /// <summary>
      /// total count of transferblocks 
      /// </summary>
      public uint BlockCount;

      internal unsafe static RawErrorState FromNative(TRawErrorState* MySet)
      {
        // A snapshot of the counters is returned, so later changes in the native state do not show
        // up in this object.
        RawErrorState MyData = new RawErrorState();
        // Each counter is cast to uint. If the native field were a signed or wider type, a
        // negative or oversized count would wrap instead of failing.
        MyData.CRCErrCount = (uint)MySet->CRCErrCount;
        MyData.SkipErrCount = (uint)MySet->SkipErrCount;
        MyData.SkipByteCount = (uint)MySet->SkipByteCount;
        MyData.GapLineCount = (uint)MySet->GapLineCount;
        MyData.GapBlockCount = (uint)MySet->GapBlockCount;
        MyData.GapBlockMaxSize = (uint)MySet->GapBlockMaxSize;
        MyData.BlockCount = (uint)MySet->BlockCount;
        return MyData;
      }
    }

    /// <summary>
    /// file header of new dump files
    /// </summary>
    public class DumpFileHeader
    {
      /// <summary>
      /// type of module file was created by
      /// </summary>
      public int ModuleType;
      /// <summary>
      /// version number of the module file was created by
      /// </summary>
      public int ModuleVersionMajor;
      /// <summary>
      /// minor version number of the module file was created by
      /// </summary>
      public int ModuleVersionMinor;
      /// <summary>
      /// background tick rates for 7 sensors
      /// </summary>
      public double[] BackgroundTickRate;
      /// <summary>
      /// name of the ddc manufacturer
      /// </summary>
      public string SetManufacturer;
      /// <summary>
      /// name of the ddc type
      /// </summary>
      public string SetType;
      /// <summary>
      /// location of the diode chamber
      /// </summary>
      public string SetLocation;
      /// <summary>
      /// sensor info's for 7 channels
      /// </summary>
      public string[] SensorInfo;
      /// <summary>
      /// XRay tube voltage at the time the file was created
      /// </summary>
      public string SettingkV;
      /// <summary>
      /// XRay tube rate at the time the file was created
      /// </summary>
      public string SettingmA;
      /// <summary>
      /// xrays blocktime for one blockage at the time the file was created
      /// </summary>
      public string SettingTime;
      /// <summary>
      /// filter data acquisition information at the time the file was created
      /// </summary>
      public string SettingFDA;
      /// <summary>
      /// user specified comments
      /// </summary>
      public string Comments;

      /// <summary>
      /// Every text field must be null-terminated in native memory, because new string reads up to
      /// the first terminating null. The arrays come from the constructor, so the header must be
      /// built with new DumpFileHeader() before the loop fills them.
      /// </summary>
      internal unsafe static DumpFileHeader FromNative(TDebugRawDumpExtended* MyData)
      {
        DumpFileHeader Myheader = new DumpFileHeader();
        Myheader.ModuleType = MyData->ModuleType;
        Myheader.ModuleVersionMajor = MyData->ModuleVersionMajor;
        Myheader.ModuleVersionMinor = MyData->ModuleVersionMinor;
        Myheader.SetManufacturer = new string(MyData->SetManufacturer);
        Myheader.SetType = new string(MyData->SetType);
        Myheader.SetLocation = new string(MyData->SetLocation);
        Myheader.SettingkV = new string(MyData->SettingkV);
        Myheader.SettingmA = new string(MyData->SettingmA);
        Myheader.SettingTime = new string(MyData->SettingTime);
        Myheader.SettingFDA = new string(MyData->SettingFDA);
        Myheader.Comments = new string(MyData->Comments);
        int i = 0;
        // Only the 7 sensor channels are copied, so index 7 of both 8-element arrays keeps its
        // constructor value of 0.0 and "".
        do
        {
          Myheader.BackgroundTickRate[i] = MyData->TickBackground[i];
          Myheader.SensorInfo[i] = new string(MyData->SensorInfo[i]);
          i++;
        }
        while (i < 7);
        return Myheader;
      }

      /// <summary>
      /// constructor
      /// </summary>
      public DumpFileHeader()
      {
        // Eight slots are allocated, while FromNative fills only indices 0 to 6.
        BackgroundTickRate = new double[8];
        int i = 0;

        SensorInfo = new String[8];
        do
        {
          // Each entry starts as "" rather than null, so the unused eighth entry and any header
          // not built by FromNative hold no nulls.
          SensorInfo[i] = "";
          i++;
        }
        while (i < 8);
      }
    }



    // special internal functions
    ~DoseSession() { DestructDose(); }
    #region IDisposable Members

    /// <summary>
    /// !!! Call Dispose, when complete, to free memory !!!
    /// </summary>
    protected unsafe virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
      // Both branches free only an owned native session and leave pNative null, so disposal
      // reaches the same end state from either path.
      if (disposing)
      {
        if (OwnCreate)
        {
          CDoseSession* CDose = pNative;
          if (CDose != null)
          {
            Module1.CDoseSession_Destroy(CDose);
            Module1.delete(CDose);
          }
        }
        pNative = null;
      }
      else
      {
        // This path is taken when disposing is false, so it does the same release through
        // DestructDose.
        DestructDose();
      }
    }


    /// <summary>
    /// !!! Call this, when complete, to free memory !!!
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      // The finalizer is suppressed because the native session is already released, and
      // DestructDose would only find a null pointer.
      GC.SuppressFinalize(this);
    }

    #endregion
  }
}
