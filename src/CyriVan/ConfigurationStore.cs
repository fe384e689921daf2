/*
 * Wraps a native configuration store pointer and exposes its module info, kV parameter list,
 * LinParameters, session profiles, file name and CRC as managed objects. The public constructor
 * creates the native store and owns it. The internal constructor borrows a pointer and never frees
 * it. Each sub-object getter reads a pointer field of the native store and returns a new wrapper
 * around it, or null when that field is null. Disposal and finalization destroy the store only
 * when it is owned, then clear the pointer.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public partial class ConfigurationStore: IDisposable {
    /// <summary>
    /// Native store pointer. The properties dereference it without a null check, so it has to be
    /// valid until disposal clears it.
    /// </summary>
    internal unsafe CConfigurationStore *pStore;
    /// <summary>
    /// True only when this wrapper created the store and so must destroy it.
    /// </summary>
    internal bool OwnCreate;
    internal unsafe ConfigurationStore(CConfigurationStore *_pStore) {
      pStore = _pStore;
      OwnCreate = false;
    }
    public unsafe ConfigurationStore() {
      pStore = CConfigurationStore.Create();
      OwnCreate = true;
    }
    ~ConfigurationStore() {
      Dispose(false);
    }
    /// <summary>
    /// Destroys the store if it is owned and clears the pointer in either case. A borrowed store is
    /// left to its owner.
    /// </summary>
    private unsafe void DestroyNative() {
      if (OwnCreate) {
        CConfigurationStore *native = pStore;
        if (native != null)
          CConfigurationStore.Destroy(native);
      }
      pStore = null;
    }
    private unsafe void ReleaseNative() {
      if (OwnCreate) {
        CConfigurationStore *native = pStore;
        if (native != null)
          CConfigurationStore.Destroy(native);
      }
      pStore = null;
    }
    /// <summary>
    /// Each read builds a new ModuleInfo around the same native pointer, so two reads give
    /// different wrapper objects that share one native object.
    /// </summary>
    public unsafe ModuleInfo ConfigModuleInfo {
      get {
        CModuleInfo *native = pStore->pModule;
        if (native == null)
          return null;
        return new ModuleInfo(native);
      } set {
        // Passes the native pointer of value to the native setter. A null value throws
        // NullReferenceException before the call.
        CConfigurationStore.SetModuleInfo(pStore, value.pModule);
      }
    }
    public unsafe KVParameterList ConfigKVParameterList {
      get {
        CKVParameterList *native = pStore->pKVParams;
        if (native == null)
          return null;
        return new KVParameterList(native);
      }
    }
    public unsafe LinParameters ConfigLinParameters {
      get {
        CLinParameters *native = pStore->pLinParams;
        if (native == null)
          return null;
        return new LinParameters(native);
      }
    }
    public unsafe SessionProfiles ConfigSessionProfiles {
      get {
        CSessionProfiles *native = pStore->pProfiles;
        if (native == null)
          return null;
        return new SessionProfiles(native);
      } set {
        CConfigurationStore.SetSessionProfile(pStore, value.pProfiles);
      }
    }
    public unsafe string Filename {
      get {
        // Copies the native file name into a new managed string on each read.
        return new string(CConfigurationStore.GetCurrentFilename(pStore));
      }
    }
    public unsafe ushort CRC {
      get {
        return pStore->CRC;
      }
    }
    /// <summary>
    /// Both branches destroy an owned store and null the pointer, so a second Dispose finds null
    /// and skips Destroy.
    /// </summary>
    protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        if (OwnCreate) {
          CConfigurationStore *native = pStore;
          if (native != null)
            CConfigurationStore.Destroy(native);
        }
        pStore = null;
      } else {
        ReleaseNative();
      }
    }
    public void Dispose() {
      Dispose(true);
      // Keeps the finalizer from running on a wrapper that has already been released.
      GC.SuppressFinalize(this);
    }
  }
}
