/*
 * Managed handle for a native kV parameter list that ConfigurationStore hands out. It only borrows
 * the pointer, and disposal and finalization both go through ReleaseNative.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CyriVan {
  public partial class KVParameterList: IDisposable {
    /// <summary>
    /// Set false by the constructor, so this wrapper does not own the list.
    /// </summary>
    internal bool OwnCreate;
    internal unsafe CKVParameterList *pNative;
    /// <summary>
    /// Borrows the native list; a null pointer is accepted.
    /// </summary>
    internal unsafe KVParameterList(CKVParameterList *_pNative) {
      OwnCreate = false;
      pNative = _pNative;
    }
    ~KVParameterList() {
      Dispose(false);
    }
    private void DestroyNative() {
      ReleaseNative();
    }
    /// <summary>
    /// Both branches take the same path, so the disposing flag makes no difference here.
    /// </summary>
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
      if (disposing) {
        ReleaseNative();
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
