using System;
using System.Runtime.CompilerServices;

namespace CyriVan
{
    /// <summary>
    /// Text, limit and calibration members of Sensor. The texts and the per ray quality factors
    /// and labels live in the native sensor's data block (CSensorData).
    /// </summary>
    public partial class Sensor
    {
        public unsafe string Name
        {
            get { return new string(this.pSensor->Ext->Name); }
            set { Native.SetString(this.pSensor->Ext->Name, 32, value); }
        }

        public unsafe string Serial
        {
            get { return new string(this.pSensor->Ext->Serial); }
            set { Native.SetString(this.pSensor->Ext->Serial, 32, value); }
        }

        public unsafe string UserUnitString
        {
            get { return new string(this.pSensor->Ext->UserUnit); }
            set { Native.SetString(this.pSensor->Ext->UserUnit, 16, value); }
        }

        public unsafe string DisplayUnit
        {
            get { return new string(this.pSensor->Ext->DisplayUnit); }
            set { Native.SetString(this.pSensor->Ext->DisplayUnit, 16, value); }
        }

        /// <summary>
        /// The double at offset 128, between LimitMeas (120) and LimitPulseWidth (136).
        /// </summary>
        public unsafe double LimitPulse
        {
            get { return *(double*)(((byte*)this.pSensor) + 128); }
            set { *(double*)(((byte*)this.pSensor) + 128) = value; }
        }

        /// <summary>
        /// Calibration factor of one ray quality; the index must lie below CSensor.MaxRayQualities.
        /// </summary>
        public unsafe double GetFactor(int RayQualityIndex)
        {
            CheckRayQualityIndex(RayQualityIndex);
            return this.pSensor->Ext->Factor[RayQualityIndex];
        }

        public unsafe void SetFactor(int RayQualityIndex, double Factor)
        {
            CheckRayQualityIndex(RayQualityIndex);
            this.pSensor->Ext->Factor[RayQualityIndex] = Factor;
        }

        /// <summary>
        /// Label of one ray quality, e.g. "RQR5".
        /// </summary>
        [IndexerName("RayQualityLabel")]
        public unsafe string this[int RayQualityIndex]
        {
            get
            {
                CheckRayQualityIndex(RayQualityIndex);
                return new string(this.pSensor->Ext->Label + RayQualityIndex * 32);
            }
            set
            {
                CheckRayQualityIndex(RayQualityIndex);
                Native.SetString(this.pSensor->Ext->Label + RayQualityIndex * 32, 32, value);
            }
        }

        private static void CheckRayQualityIndex(int RayQualityIndex)
        {
            if (RayQualityIndex < 0 || RayQualityIndex >= CSensor.MaxRayQualities)
                throw new Exception("parameter error");
        }
    }
}
