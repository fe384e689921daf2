/*
 * Gives managed access to one native kV parameter set through the pointer in pNative. The
 * constructor rejects a null pointer. After that, each property does one of three things: it reads
 * or writes a field of the native struct, casts an int field to or from one of the nested enums,
 * or passes the pointer to a native name or description accessor. A few values are fixed in
 * managed code rather than read from native memory. The finalizer and Dispose both end in
 * ReleaseNative.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public partial class KVParameters: IDisposable {
    /// <summary>
    /// The constructor leaves OwnCreate false, so these parameters borrow their native object;
    /// CreateStandardSet returns an owned set.
    /// </summary>
    internal bool OwnCreate;
    /// <summary>
    /// Every accessor goes through this one pointer. Two wrappers built on the same native pointer
    /// therefore see each other's writes at once.
    /// </summary>
    internal unsafe CKVParameters *pNative;
    /// <summary>
    /// Refuses null, so every property can dereference pNative without a check.
    /// </summary>
    internal unsafe KVParameters(CKVParameters *_pNative) {
      // Throws a plain Exception, not ArgumentNullException, so a caller catching by type has to
      // catch Exception.
      if (_pNative == null)
        throw new Exception("Parameter Error");
      OwnCreate = false;
      pNative = _pNative;
    }
    /// <summary>
    /// Runs only when Dispose was not called, because Dispose suppresses finalization. It takes the
    /// disposing false path, which releases the same way here.
    /// </summary>
    ~KVParameters() {
      Dispose(false);
    }
    /// <summary>
    /// Only forwards to ReleaseNative, so both names lead to the same release.
    /// </summary>
    private void DestroyNative() {
      ReleaseNative();
    }
    /// <summary>
    /// Every property reads or writes the native struct in place. A setter changes the shared
    /// parameter set, not a copy.
    /// </summary>
    public unsafe int itermax {
      get {
        return pNative->itermax;
      }
      set {
        // Nothing checks the range, so any int, including zero or a negative number, is written to
        // the native struct as given.
        pNative->itermax = value;
      }
    }
    public unsafe double thV {
      get {
        return pNative->thV;
      }
      set {
        // Doubles are stored as given, so NaN or infinity passes through to the native side
        // unchecked.
        pNative->thV = value;
      }
    }
    public unsafe double thxf {
      get {
        return pNative->thxf;
      }
      set {
        pNative->thxf = value;
      }
    }
    public unsafe double xfs {
      get {
        return pNative->xfs;
      }
      set {
        pNative->xfs = value;
      }
    }
    public unsafe double xfr {
      get {
        return pNative->xfr;
      }
      set {
        pNative->xfr = value;
      }
    }
    public unsafe double xmax {
      get {
        return pNative->xmax;
      }
      set {
        pNative->xmax = value;
      }
    }
    public unsafe double xmin {
      get {
        return pNative->xmin;
      }
      set {
        pNative->xmin = value;
      }
    }
    public unsafe double Vstart {
      get {
        return pNative->Vstart;
      }
      set {
        pNative->Vstart = value;
      }
    }
    public unsafe double Vmax {
      get {
        return pNative->Vmax;
      }
      set {
        pNative->Vmax = value;
      }
    }
    public unsafe double Vmin {
      get {
        return pNative->Vmin;
      }
      set {
        pNative->Vmin = value;
      }
    }
    public unsafe double Vsw {
      get {
        return pNative->Vsw;
      }
      set {
        pNative->Vsw = value;
      }
    }
    public unsafe double V1sw {
      get {
        return pNative->V1sw;
      }
      set {
        pNative->V1sw = value;
      }
    }
    public unsafe double xsw {
      get {
        return pNative->xsw;
      }
      set {
        pNative->xsw = value;
      }
    }
    /// <summary>
    /// Gain, TimeLimit and Percent1 have only getters, so managed code can read these native fields
    /// but cannot change them.
    /// </summary>
    public unsafe double Gain {
      get {
        return pNative->Gain;
      }
    }
    public unsafe double TimeLimit {
      get {
        return pNative->TimeLimit;
      }
    }
    public unsafe double Percent1 {
      get {
        return pNative->Percent1;
      }
    }
    /// <summary>
    /// SlowSamples, MinSampleCount, D1Limit, D2Limit and RelCo are constants, not native fields.
    /// They have no setters and the same value for every instance.
    /// </summary>
    public double SlowSamples {
      // This is a double, while MinSampleCount is an int, so mixing them in arithmetic promotes
      // the sample count to double.
      get {
        return 2000.0;
      }
    }
    public int MinSampleCount {
      get {
        return 10;
      }
    }
    public double D1Limit {
      get {
        return 4.0;
      }
    }
    public double D2Limit {
      get {
        return 3.0;
      }
    }
    public double RelCo {
      get {
        return 0.1;
      }
    }
    /// <summary>
    /// Enum casts carry no range check, so any stored int comes back as an enum value even when no
    /// name matches it.
    /// </summary>
    public unsafe PPVMethods PPVMethod {
      get {
        return (PPVMethods)pNative->PPVMethod;
      }
      set {
        pNative->PPVMethod = (int)value;
      }
    }
    public unsafe bool EichFlag {
      get {
        return pNative->EichFlag;
      }
      set {
        pNative->EichFlag = value;
      }
    }
    public unsafe int ID {
      get {
        return pNative->ID;
      }
      set {
        pNative->ID = value;
      }
    }
    public unsafe int IconID {
      get {
        return pNative->IconID;
      }
      set {
        pNative->IconID = value;
      }
    }
    public unsafe string Name {
      get {
        // Each get copies the native text into a new managed string. A string already returned
        // does not change when the native name changes later.
        return new string(CKVParameters.GetName(pNative));
      }
      set {
        // The wrapper keeps no copy of the name. The next get reads it back from native memory
        // through GetName.
        CKVParameters.SetName(pNative, value);
      }
    }
    public unsafe string Description {
      get {
        return new string(CKVParameters.GetDesc(pNative));
      }
      set {
        CKVParameters.SetDesc(pNative, value);
      }
    }
    public unsafe Modalities ModalityType {
      get {
        // A stored 1 reads back as Mammo, and writing Other stores 2 in the native int.
        return (Modalities)pNative->ModalityType;
      }
      set {
        pNative->ModalityType = (int)value;
      }
    }
    public unsafe bool StandardSet {
      get {
        return pNative->StandardSet;
      }
      set {
        pNative->StandardSet = value;
      }
    }
    public unsafe int AnodeID {
      get {
        return pNative->AnodeID;
      }
      set {
        pNative->AnodeID = value;
      }
    }
    public unsafe int FilterID {
      get {
        return pNative->FilterID;
      }
      set {
        pNative->FilterID = value;
      }
    }
    public unsafe int TubeID {
      get {
        return pNative->TubeID;
      }
      set {
        pNative->TubeID = value;
      }
    }
    /// <summary>
    /// Has only a getter, so the value can be read here but not changed.
    /// </summary>
    public unsafe int InitialConfigVersion {
      get {
        return pNative->InitialConfigVersion;
      }
    }
    public unsafe double kVPolynomFactorA {
      get {
        return pNative->kVPolynomFactorA;
      }
      set {
        pNative->kVPolynomFactorA = value;
      }
    }
    public unsafe double kVPolynomFactorB {
      get {
        return pNative->kVPolynomFactorB;
      }
      set {
        pNative->kVPolynomFactorB = value;
      }
    }
    public unsafe double kVPolynomFactorC {
      get {
        return pNative->kVPolynomFactorC;
      }
      set {
        pNative->kVPolynomFactorC = value;
      }
    }
    public unsafe double DoseCorrectionFactor {
      get {
        return pNative->DoseCorrectionFactor;
      }
      set {
        pNative->DoseCorrectionFactor = value;
      }
    }
    public unsafe DoseCorrectionLevels DoseCorrectionLevel {
      get {
        // Writing OnAndDisablekV stores 3 in the native field. Reading 3 back gives the same
        // member.
        return (DoseCorrectionLevels)pNative->DoseCorrectionLevel;
      }
      set {
        pNative->DoseCorrectionLevel = (int)value;
      }
    }
    public unsafe TriggerLevels TriggerLevel {
      get {
        return (TriggerLevels)pNative->TriggerLevel;
      }
      set {
        pNative->TriggerLevel = (int)value;
      }
    }
    public unsafe double HvlCorrectionCoefficientA {
      get {
        return pNative->HvlCorrectionCoefficientA;
      }
      set {
        pNative->HvlCorrectionCoefficientA = value;
      }
    }
    public unsafe double HvlCorrectionCoefficientB {
      get {
        return pNative->HvlCorrectionCoefficientB;
      }
      set {
        pNative->HvlCorrectionCoefficientB = value;
      }
    }
    public unsafe double HvlCorrectionCoefficientC {
      get {
        return pNative->HvlCorrectionCoefficientC;
      }
      set {
        pNative->HvlCorrectionCoefficientC = value;
      }
    }
    /// <summary>
    /// Both paths go through ReleaseNative, so explicit disposal and finalization release the same
    /// way.
    /// </summary>
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        ReleaseNative();
      } else {
        ReleaseNative();
      }
    }
    /// <summary>
    /// Suppressing finalization stops ReleaseNative from running a second time from the finalizer.
    /// </summary>
    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    /// <summary>
    /// Values run from 0 to 7 with no gaps, listed from highest to lowest like the other nested
    /// enums. No property in this class casts to this type.
    /// </summary>
    public enum CoeffTypes {
      e = 6,
      dd = 7,
      ad = 5,
      a3 = 4,
      b2 = 3,
      b1 = 2,
      a2 = 1,
      a1 = 0,
    }
    /// <summary>
    /// A zeroed native ModalityType field reads as RadFlu, because that member is 0.
    /// </summary>
    public enum Modalities {
      Other = 2,
      Mammo = 1,
      RadFlu = 0,
    }
    /// <summary>
    /// A zeroed native PPVMethod field reads as PPVStandard.
    /// </summary>
    public enum PPVMethods {
      PPVMammo = 1,
      PPVStandard = 0,
    }
    public enum DoseCorrectionLevels {
      OnAndDisablekV = 3,
      Always = 2,
      Fallback = 1,
      Off = 0,
    }
    /// <summary>
    /// A zeroed native TriggerLevel field reads as Standard.
    /// </summary>
    public enum TriggerLevels {
      Reduced = 1,
      Standard = 0,
    }
    /// <summary>
    /// Undefined is -1, so a valid tube type is never negative.
    /// </summary>
    public enum TubeTypes {
      /// <summary>
      /// GE, OEM and General hold 2, 1 and 0. TubeID is exposed here as a plain int, not as this
      /// enum.
      /// </summary>
      GE = 2,
      OEM = 1,
      General = 0,
      Undefined = -1,
    }
    /// <summary>
    /// None is 0, so a zeroed int maps to None. AnodeID and FilterID are plain int properties in
    /// this class and are never cast to this enum.
    /// </summary>
    public enum AnodeFilterMaterials {
      Cu = 7,
      Pd = 6,
      Ag = 5,
      Al = 4,
      W = 3,
      Rh = 2,
      Mo = 1,
      None = 0,
    }
  }
}
