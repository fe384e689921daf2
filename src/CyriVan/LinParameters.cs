/*
 * Wraps a native LinParameters struct and reads and writes its Enabled flag, MasterStartFrequency
 * and MasterFactor directly in native memory. Changes show at once to anyone sharing the pointer,
 * such as the ConfigurationStore it came from.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public class LinParameters: IDisposable {
    /// <summary>
    /// The constructor sets it false, so Dispose only clears the pointer and does not destroy the
    /// parameters.
    /// </summary>
    internal bool OwnCreate;
    internal unsafe CLinParameters *pNative;
    /// <summary>
    /// Rejects a null pointer so the accessors can dereference pNative. ConfigurationStore returns
    /// null instead of calling this when its field is null.
    /// </summary>
    internal unsafe LinParameters(CLinParameters *_pNative) {
      if (_pNative == null)
        throw new Exception("parameter error");
      OwnCreate = false;
      pNative = _pNative;
    }
    ~LinParameters() {
      Dispose(false);
    }
    private unsafe void ReleaseNative() {
      if (OwnCreate) {
        CLinParameters *native = pNative;
        if (native != null)
          CLinParameters.Destroy(native);
      }
      pNative = null;
    }
    private unsafe void DestroyNative() {
      if (OwnCreate) {
        CLinParameters *native = pNative;
        if (native != null)
          CLinParameters.Destroy(native);
      }
      pNative = null;
    }
    /// <summary>
    /// Reads and writes go straight to the native struct, with no copy kept in managed memory.
    /// </summary>
    public unsafe bool Enabled {
      get {
        return pNative->Enabled;
      }
      set {
        pNative->Enabled = value;
      }
    }
    public unsafe uint MasterStartFrequency {
      get {
        return pNative->MasterStartFrequency;
      }
      set {
        pNative->MasterStartFrequency = (uint)value;
      }
    }
    public unsafe double MasterFactor {
      get {
        return pNative->MasterFactor;
      }
      set {
        pNative->MasterFactor = value;
      }
    }
    /// <summary>
    /// Both branches destroy only owned parameters and then null the pointer. The accessors
    /// dereference pNative, so use them only before disposal.
    /// </summary>
    protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        if (OwnCreate) {
          CLinParameters *native = pNative;
          if (native != null)
            CLinParameters.Destroy(native);
        }
        pNative = null;
      } else {
        ReleaseNative();
      }
    }
    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
