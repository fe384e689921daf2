using System;

namespace CyriVan
{
    /// <summary>
    /// Name, serial, sensor access and release of ModuleInfo. The sensors belong to the native
    /// module, so the returned Sensor wrappers borrow them.
    /// </summary>
    public partial class ModuleInfo
    {
        public unsafe string Name
        {
            get { return new string(this.pModule->Name); }
            set { Native.SetString(this.pModule->Name, 28, value); }
        }

        public unsafe string Serial
        {
            get { return new string(this.pModule->Serial); }
            set { Native.SetString(this.pModule->Serial, 32, value); }
        }

        public unsafe Sensor GetSensorByListIndex(int ListIndex)
        {
            if (ListIndex < 0 || ListIndex >= *(int*)(((byte*)this.pModule) + 120))
                throw new Exception("parameter error");
            return new Sensor(&this.pModule->Sensors[ListIndex]);
        }

        /// <summary>
        /// Returns null when no sensor has that ID.
        /// </summary>
        public unsafe Sensor GetSensorByID(int SensorID)
        {
            int count = *(int*)(((byte*)this.pModule) + 120);
            for (int i = 0; i < count; i++)
            {
                if (this.pModule->Sensors[i].ID == SensorID)
                    return new Sensor(&this.pModule->Sensors[i]);
            }
            return null;
        }

        ~ModuleInfo()
        {
            this.Dispose(false);
        }

        // Explicit disposal: an owned module is destroyed with its sensors.
        private unsafe void Free()
        {
            if (this.OwnCreate)
            {
                CModuleInfo* native = this.pModule;
                if (native != null)
                {
                    Module1.CModuleInfo_Destruct(native);
                    Module1.delete(native);
                }
            }
            this.pModule = null;
        }

        // Finalizer path, same steps.
        private void DisposeUnmanaged()
        {
            this.Free();
        }
    }
}
