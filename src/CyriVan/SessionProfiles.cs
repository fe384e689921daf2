/*
 * Wraps a native session profile collection, exposing its name, description and count and letting
 * callers delete every profile in it. It is owned when it comes from the public constructor or
 * CreateSimProfiles, and borrowed when ConfigurationStore hands out its pointer. Only owned
 * collections are destroyed on disposal or finalization.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public partial class SessionProfiles: IDisposable {
    internal bool OwnCreate;
    internal unsafe CSessionProfiles *pProfiles;
    internal unsafe SessionProfiles(CSessionProfiles *_pProfiles) {
      OwnCreate = false;
      pProfiles = _pProfiles;
    }
    public unsafe SessionProfiles() {
      OwnCreate = true;
      pProfiles = CSessionProfiles.Create();
    }
    ~SessionProfiles() {
      Dispose(false);
    }
    /// <summary>
    /// Destroys an owned collection but leaves pProfiles unchanged for both owned and borrowed
    /// wrappers.
    /// </summary>
    private unsafe void ReleaseNative() {
      if (OwnCreate) {
        CSessionProfiles *native = pProfiles;
        if (native != null)
          CSessionProfiles.Destroy(native);
      }
    }
    private unsafe void DestroyNative() {
      if (OwnCreate) {
        CSessionProfiles *native = pProfiles;
        if (native != null)
          CSessionProfiles.Destroy(native);
      }
    }
    /// <summary>
    /// Wraps the native simulation set through the borrowing constructor, then marks it as owned so
    /// Dispose destroys it.
    /// </summary>
    public static unsafe SessionProfiles CreateSimProfiles() {
      SessionProfiles sessionProfiles = new SessionProfiles(CSessionProfiles.CreateSimProfiles());
      sessionProfiles.OwnCreate = true;
      return sessionProfiles;
    }
    public unsafe string Name {
      get {
        return new string(CSessionProfiles.GetName(pProfiles));
      }
    }
    public unsafe string Description {
      get {
        return new string(CSessionProfiles.GetDesc(pProfiles));
      }
    }
    /// <summary>
    /// Works on the native collection in place. When this wrapper was borrowed from a
    /// ConfigurationStore, that store sees the profiles removed.
    /// </summary>
    public unsafe void DeleteAllProfiles() {
      CSessionProfiles.DeleteAllProfiles(pProfiles);
    }
    public unsafe int Count {
      get {
        return pProfiles->Count;
      }
    }
    /// <summary>
    /// The pointer is cleared only in the owned branch. A borrowed wrapper keeps its pointer after
    /// Dispose, and its members still reach the native collection.
    /// </summary>
    protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        if (OwnCreate) {
          CSessionProfiles *native = pProfiles;
          if (native != null)
            CSessionProfiles.Destroy(native);
          pProfiles = null;
        }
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
