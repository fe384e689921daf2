/*
 * Wraps one native session profile and exposes its settings as properties that read and write the
 * native struct in place, with enums stored natively as ints. A profile is owned when it comes
 * from the public constructor or Clone. It is borrowed when it comes from the internal constructor
 * with an existing native pointer. GetDoseChannelMap asks the native side for the type of each
 * channel and lists the dose channels, internal ones first. Disposal destroys only owned profiles
 * and clears the pointer.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public partial class SessionProfile: IDisposable {
    internal bool OwnCreate;
    /// <summary>
    /// Neither constructor checks this for null, and the properties dereference it directly.
    /// </summary>
    internal unsafe CSessionProfile *pProfile;
    internal unsafe SessionProfile(CSessionProfile *_pProfile) {
      OwnCreate = false;
      pProfile = _pProfile;
    }
    public unsafe SessionProfile() {
      OwnCreate = true;
      pProfile = CSessionProfile.Create();
    }
    ~SessionProfile() {
      Dispose(false);
    }
    /// <summary>
    /// Destroys an owned profile and nulls the pointer. A borrowed profile stays alive for its
    /// owner.
    /// </summary>
    private unsafe void ReleaseNative() {
      if (OwnCreate) {
        CSessionProfile *native = pProfile;
        if (native != null)
          CSessionProfile.Destroy(native);
      }
      pProfile = null;
    }
    private unsafe void DestroyNative() {
      if (OwnCreate) {
        CSessionProfile *native = pProfile;
        if (native != null)
          CSessionProfile.Destroy(native);
      }
      pProfile = null;
    }
    public unsafe int ProfileID {
      get {
        return pProfile->ProfileID;
      }
    }
    public unsafe string Name {
      get {
        // Copies the native name into a new managed string on every read. Description below does
        // the same.
        return new string(CSessionProfile.GetName(pProfile));
      }
    }
    public unsafe string Description {
      get {
        return new string(CSessionProfile.GetDesc(pProfile));
      }
    }
    public unsafe bool Active {
      get {
        return pProfile->Active;
      }
      set {
        pProfile->Active = value;
      }
    }
    /// <summary>
    /// The cast does not check the value. An int with no matching ProfileIcons member comes back as
    /// that raw number rather than failing.
    /// </summary>
    public unsafe ProfileIcons IconID {
      get {
        return (ProfileIcons)pProfile->IconID;
      }
      set {
        pProfile->IconID = (int)value;
      }
    }
    public unsafe bool UseLinearizer {
      get {
        return pProfile->UseLinearizer;
      }
      set {
        pProfile->UseLinearizer = value;
      }
    }
    public unsafe bool UseTimePostFilter {
      get {
        return pProfile->UseTimePostFilter;
      }
      set {
        pProfile->UseTimePostFilter = value;
      }
    }
    /// <summary>
    /// Stored natively as an int, with the same unchecked casts as IconID.
    /// </summary>
    public unsafe TimePostFilterMethods TimePostFilterMethod {
      get {
        return (TimePostFilterMethods)pProfile->TimePostFilterMethod;
      }
      set {
        pProfile->TimePostFilterMethod = (int)value;
      }
    }
    public unsafe bool UsePulseTrigger {
      get {
        return pProfile->UsePulseTrigger;
      }
      set {
        pProfile->UsePulseTrigger = value;
      }
    }
    public unsafe bool UseAutoStoreReset {
      get {
        return pProfile->UseAutoStoreReset;
      }
      set {
        pProfile->UseAutoStoreReset = value;
      }
    }
    public unsafe bool UseQuotient {
      get {
        return pProfile->UseQuotient;
      }
      set {
        pProfile->UseQuotient = value;
      }
    }
    public unsafe bool UsePostKV {
      get {
        return pProfile->UsePostKV;
      }
      set {
        pProfile->UsePostKV = value;
      }
    }
    public unsafe bool UseOnlineKV {
      get {
        return pProfile->UseOnlineKV;
      }
      set {
        pProfile->UseOnlineKV = value;
      }
    }
    public unsafe bool AskForRayQualityChoice {
      get {
        return pProfile->AskForRayQualityChoice;
      }
      set {
        pProfile->AskForRayQualityChoice = value;
      }
    }
    public unsafe bool UseBackgroundCompensation {
      get {
        return pProfile->UseBackgroundCompensation;
      }
      set {
        pProfile->UseBackgroundCompensation = value;
      }
    }
    public unsafe bool UseSensorUserFactors {
      get {
        return pProfile->UseSensorUserFactors;
      }
      set {
        pProfile->UseSensorUserFactors = value;
      }
    }
    public unsafe bool UseSensorThresholds {
      get {
        return pProfile->UseSensorThresholds;
      }
      set {
        pProfile->UseSensorThresholds = value;
      }
    }
    /// <summary>
    /// Read-only here, unlike the divident and divisor channel indices below, which also have
    /// setters.
    /// </summary>
    public unsafe int TriggerChIndex {
      get {
        return pProfile->TriggerChIndex;
      }
    }
    public unsafe int Intervall {
      get {
        return pProfile->Intervall;
      }
      set {
        pProfile->Intervall = value;
      }
    }
    /// <summary>
    /// ChannelCount also bounds the loops in GetDoseChannelMap, so changing it changes which
    /// channels are scanned.
    /// </summary>
    public unsafe int ChannelCount {
      get {
        return pProfile->ChannelCount;
      }
      set {
        pProfile->ChannelCount = value;
      }
    }
    public unsafe int MaxStoreTime {
      get {
        return pProfile->MaxStoreTime;
      }
      set {
        pProfile->MaxStoreTime = value;
      }
    }
    public unsafe int DividentChIndex {
      get {
        return pProfile->DividentChIndex;
      }
      set {
        pProfile->DividentChIndex = value;
      }
    }
    public unsafe int DivisorChIndex {
      get {
        return pProfile->DivisorChIndex;
      }
      set {
        pProfile->DivisorChIndex = value;
      }
    }
    public unsafe double LimitMeas {
      get {
        return pProfile->LimitMeas;
      }
    }
    public unsafe double TimePostFilterThreshold {
      get {
        return pProfile->TimePostFilterThreshold;
      }
      set {
        pProfile->TimePostFilterThreshold = value;
      }
    }
    public unsafe int SensorChoiceCount {
      get {
        return pProfile->SensorChoiceCount;
      }
    }
    /// <summary>
    /// Builds an array of dose channel indices. The first pass counts internal and external dose
    /// channels to size the array, the second writes internal ones in ascending order, and the
    /// third appends external ones. For ChannelCount 4 with types Unused, DoseExternal,
    /// DoseInternal, DoseExternal, count is 3 and the result is [2, 1, 3]. A ChannelCount of zero
    /// or below gives an empty array.
    /// </summary>
    public unsafe int[] GetDoseChannelMap() {
      int num = pProfile->ChannelCount;
      int count = 0;
      for (int i = 0; i < num; i++) {
        ChannelTypes type = (ChannelTypes)CSessionProfile.GetChannelType(pProfile, i);
        if (type == ChannelTypes.ChannelTypeDoseExternal || type == ChannelTypes.ChannelTypeDoseInternal)
          count++;
      }
      // The size comes from the first pass, and the two filling passes match exactly the same two
      // types, so index ends at count.
      int[] map = new int[count];
      int index = 0;
      for (int i = 0; i < num; i++) {
        if ((ChannelTypes)CSessionProfile.GetChannelType(pProfile, i) == ChannelTypes.ChannelTypeDoseInternal)
          map[index++] = i;
      }
      for (int i = 0; i < num; i++) {
        if ((ChannelTypes)CSessionProfile.GetChannelType(pProfile, i) == ChannelTypes.ChannelTypeDoseExternal)
          map[index++] = i;
      }
      return map;
    }
    /// <summary>
    /// The native copy is wrapped with the borrowing constructor and then marked as owned, so
    /// disposing the clone destroys the copy and not the source profile.
    /// </summary>
    public unsafe SessionProfile Clone() {
      SessionProfile sp;
      try {
        sp = new SessionProfile(CSessionProfile.Clone(pProfile));
        sp.OwnCreate = true;
        return sp;
      } catch (Exception e) {
        throw new Exception("Clone error", e);
      }
    }
    /// <summary>
    /// Stored natively as an int. By the enum values, 0 means per second and 1 means per minute.
    /// </summary>
    public unsafe RateBaseTimes RateBaseTime {
      get {
        return (RateBaseTimes)pProfile->RateBaseTime;
      }
      set {
        pProfile->RateBaseTime = (int)value;
      }
    }
    public unsafe int kVProfileID {
      get {
        return pProfile->kVProfileID;
      }
      set {
        pProfile->kVProfileID = value;
      }
    }
    public unsafe bool StandardProfile {
      get {
        return pProfile->StandardProfile;
      }
      set {
        pProfile->StandardProfile = value;
      }
    }
    public unsafe int InitialConfigVersion {
      get {
        return pProfile->InitialConfigVersion;
      }
    }
    /// <summary>
    /// Both branches destroy an owned profile and clear the pointer, so a second Dispose finds null
    /// and skips Destroy.
    /// </summary>
    protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        if (OwnCreate) {
          CSessionProfile *native = pProfile;
          if (native != null)
            CSessionProfile.Destroy(native);
        }
        pProfile = null;
      } else {
        ReleaseNative();
      }
    }
    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    public enum RateBaseTimes {
      RateBaseTimeMinute = 1,
      RateBaseTimeSecond = 0,
    }
    public enum KVAlgorithms {
      NewkVAlg = 1,
      OldkVAlg = 0,
    }
    public enum ProfileIcons {
      IconProfileUser4 = 13,
      IconProfileUser3 = 12,
      IconProfileUser2 = 11,
      IconProfileUser1 = 10,
      IconProfileOemS = 9,
      IconProfileOem3 = 8,
      IconProfileOem2 = 7,
      IconProfileOem1 = 6,
      IconProfileCT = 5,
      IconProfileDental = 4,
      IconProfileMammography = 3,
      IconProfileFluoroscopy = 2,
      IconProfileRadiography = 1,
      IconProfileNone = 0,
    }
    public enum TimePostFilterMethods {
      PostFilterSmooth = 3,
      PostFilterSmart = 2,
      PostFilterStandard = 1,
      PostFilterSections = 0,
    }
    /// <summary>
    /// Values returned by the native GetChannelType. GetDoseChannelMap selects only DoseInternal
    /// (1) and DoseExternal (2).
    /// </summary>
    public enum ChannelTypes {
      ChannelTypeSpecial = 6,
      ChannelTypeKVBottom = 5,
      ChannelTypeKVMiddle = 4,
      ChannelTypeKVTop = 3,
      ChannelTypeDoseExternal = 2,
      ChannelTypeDoseInternal = 1,
      ChannelTypeUnused = 0,
    }
  }
}
