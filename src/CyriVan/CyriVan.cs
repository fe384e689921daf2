/*
 * Managed wrappers that expose a native sensor record and a native module record through raw
 * pointers, reading and writing each property at a fixed byte offset into the native block. Each
 * wrapper either allocates and constructs its own 240-byte block, which it then owns, or borrows a
 * pointer handed in by other code, and OwnCreate records which. Disposal frees only owned blocks
 * and then clears the pointer, so accessors need a live pointer. Sensor.CopyFrom moves one
 * sensor's settings into another, and BaseUnitList pairs base-unit codes with display names.
 */
namespace CyriVan
{
    using ATL;
    using Microsoft.VisualC;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Xml.Serialization;

    public partial class Sensor : IDisposable
    {
        // Nested Types
        public class BaseUnitInfo
        {
            // Fields
            private Sensor.SensorBaseUnits myID;
            /// <summary>
            /// Both fields are set once in the constructor and exposed only through read-only
            /// properties, so an instance never changes after it is created.
            /// </summary>
            private string myUnitName;

            // Methods
            public BaseUnitInfo(string Name, Sensor.SensorBaseUnits _ID)
            {
                this.myUnitName = Name;
                this.myID = _ID;
            }
            
            // Properties
            public Sensor.SensorBaseUnits ID
            {
                get
                {
                    return this.myID;
                }
            }

            public string Name
            {
                get
                {
                    return this.myUnitName;
                }
            }
        }

        /// <summary>
        /// Codes 0 to 10 run without gaps, while UnitUser stands apart at 0x63 (99); BaseUnit
        /// stores the chosen code as a 32-bit int at offset 0x10 of the sensor block.
        /// </summary>
        public enum SensorBaseUnits
        {
            UnitUser = 0x63,
            UnitLight = 10,
            UnitAmpere = 9,
            UnitAmpereSeconds = 8,
            UnitDAP = 7,
            UnitLuminance = 6,
            UnitWeight = 5,
            UnitMetric = 4,
            UnitVoltage = 3,
            UnitDose = 2,
            UnitCharge = 1,
            UnitCount = 0
        }

        /// <summary>
        /// IconID stores these codes as a 32-bit int at offset 0x18; they run without gaps from
        /// IconNone at 0 to IconmAInvasive at 0x10 (16).
        /// </summary>
        public enum SensorIcons
        {
            IconmAInvasive = 0x10,
            IconmAClamp = 15,
            IconMultikV = 14,
            IconScope = 13,
            IconInternalkV = 12,
            IconUser3 = 11,
            IconUser2 = 10,
            IconUser1 = 9,
            IconSandwich = 8,
            IconPatient = 7,
            IconIC300 = 6,
            IconDCT10 = 5,
            IconR100 = 4,
            IconRQM = 3,
            IconRQA = 2,
            IconRQX = 1,
            IconNone = 0
        }

        /// <summary>
        /// The order matters when reading raw values: SIStandardScaling is 0 and SINoScaling is 1.
        /// SensorSIScaling keeps the code as an int at offset 200.
        /// </summary>
        public enum SensorSIScalings
        {
            SINoScaling = 1,
            SIStandardScaling = 0
        }

        /// <summary>
        /// SensorType keeps these codes as an int at offset 0xe4 (228).
        /// </summary>
        public enum SensorTypes
        {
            SensorTypeIR = 4,
            SensorTypeDummy = 3,
            SensorTypeOptional = 2,
            SensorTypeMulti = 1,
            SensorTypeOther = 0
        }

        // Fields
        internal bool OwnCreate;
        
        /// <summary>
        /// Every property below dereferences this pointer at a fixed offset without testing it for
        /// null, so it must point at a live block from construction until disposal, which sets it
        /// to null. OwnCreate decides whether disposal also destructs and frees the block.
        /// </summary>
        internal unsafe CSensor* pSensor;

        // Methods
        public unsafe Sensor()
        {
            // This instance builds the block itself and therefore owns it, so disposal will
            // destruct and free it.
            this.OwnCreate = true;
            bool flag = false;
            // 240 bytes are allocated, then built in place by CSensor_Construct. If it throws, flag
            // stays false and the finally block frees the raw block; on success the block is kept.
            // A null allocation leaves pSensor null.
            CSensor* block = (CSensor*)Module1.@new(240u);
            CSensor* csensorPtrValue;
            try
            {
                if (block != null)
                {
                    csensorPtrValue = Module1.CSensor_Construct(block);
                }
                else
                {
                    csensorPtrValue = null;
                }
                flag = true;
            }
            finally
            {
                if (!flag)
                {
                    Module1.delete(block);
                }
            }
            this.pSensor = csensorPtrValue;
        }

        /// <summary>
        /// Borrows a pointer owned elsewhere: with OwnCreate false, disposal only clears pSensor
        /// and never destructs or frees the block, so the owner must keep the block alive for as
        /// long as this wrapper is used.
        /// </summary>
        internal unsafe Sensor(CSensor* _pSensor)
        {
            this.OwnCreate = false;
            this.pSensor = _pSensor;
        }

        /// <summary>
        /// Frees only an owned object, running CSensor_Destruct before delete. The pointer is always
        /// cleared, so a repeated call finds null and frees nothing.
        /// </summary>
        private unsafe void ReleaseNative()
        {
            if (this.OwnCreate)
            {
                CSensor* native = this.pSensor;
                if (native != null)
                {
                    Module1.CSensor_Destruct(native);
                    Module1.delete(native);
                }
            }
            this.pSensor = null;
        }

        /// <summary>
        /// Works the same way as ReleaseNative: an owned, non-null block is destructed and then
        /// freed, and the pointer is cleared in every case.
        /// </summary>
        private unsafe void DestroyNative()
        {
            if (this.OwnCreate)
            {
                CSensor* native = this.pSensor;
                if (native != null)
                {
                    Module1.CSensor_Destruct(native);
                    Module1.delete(native);
                }
            }
            this.pSensor = null;
        }

        /// <summary>
        /// Read-only int at offset 12. CopyFrom does not copy it, so a destination sensor keeps its
        /// own ID.
        /// </summary>
        public unsafe int ID
        {
            get
            {
                return *(int*)(((byte*)this.pSensor) + 12);
            }
        }

        /// <summary>
        /// The int at offset 0x10 (16) is cast to SensorBaseUnits without a range check, so a
        /// stored number with no matching member still comes back as that number.
        /// </summary>
        public unsafe Sensor.SensorBaseUnits BaseUnit
        {
            get
            {
                return (Sensor.SensorBaseUnits)(*(int*)(((byte*)this.pSensor) + 0x10));
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 0x10) = (int)value;
            }
        }

        /// <summary>
        /// One byte at offset 20: any nonzero byte reads as true, and a write stores the bool as a
        /// single byte. The U1 marshaling gives the property the same one-byte form for native
        /// callers.
        /// </summary>
        public unsafe bool Active
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 20) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 20)) = value;
            }
        }
       
        /// <summary>
        /// Int at offset 0x18 (24), cast both ways without checking it against SensorIcons.
        /// </summary>
        public unsafe Sensor.SensorIcons IconID
        {
            get
            {
                return (Sensor.SensorIcons)(*(int*)(((byte*)this.pSensor) + 0x18));
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 0x18) = (int)value;
            }
        }
        
        /// <summary>
        /// Int at offset 0x70 (112). CopyFrom sets this before its factor loop, because the loop
        /// bound is read back from this field.
        /// </summary>
        public unsafe int RayQualitiesCount
        {
            get
            {
                return *(int*)(((byte*)this.pSensor) + 0x70);
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 0x70) = (int)value;
            }
        }

        /// <summary>
        /// The three ray-quality ints sit next to each other at 104, 108 and 112. Their setters
        /// store values as given, without checking an index against RayQualitiesCount.
        /// </summary>
        public unsafe int RayQualityIndex
        {
            get
            {
                return *(int*)(((byte*)this.pSensor) + 0x6c);
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 0x6c) = (int)value;
            }
        }
        
      
        /// <summary>
        /// Int at offset 0x68 (104), the lowest of the three ray-quality fields.
        /// </summary>
        public unsafe int StandardRayQualityIndex
        {
            get
            {
                return *(int*)(((byte*)this.pSensor) + 0x68);
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 0x68) = (int)value;
            }
        }

        
        /// <summary>
        /// Double at offset 120. LimitPulseWidth (int at 136) and LimitTimeFilter (double at 144)
        /// follow it in the block.
        /// </summary>
        public unsafe double LimitMeas
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 120);
            }
            set
            {
                *(double*)(((byte*)this.pSensor) + 120) = value;
            }
        }
      
        public unsafe double LimitTimeFilter
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 144);
            }
            set
            {
                *(double*)(((byte*)this.pSensor) + 144) = value;
            }
        }

        /// <summary>
        /// Int at offset 136, between the double at 120 and the double at 144.
        /// </summary>
        public unsafe int LimitPulseWidth
        {
            get
            {
                return *(int*)(((byte*)this.pSensor) + 136);
            }
            set
            {
                *(int*)(((byte*)this.pSensor) + 136) = (int)value;
            }
        }

        /// <summary>
        /// One byte at 0x98 (152); any nonzero value reads as true.
        /// </summary>
        public unsafe bool UseDisplayUnit
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 0x98) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 0x98)) = value;
            }
        }
        
        /// <summary>
        /// Double at offset 160; DisplayUnitAdditive follows at 0xa8 (168).
        /// </summary>
        public unsafe double DisplayUnitFactor
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 160);
            }
            set
            {
                *(double*)(((byte*)this.pSensor) + 160) = value;
            }
        }

        public unsafe double DisplayUnitAdditive
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 0xa8);
            }
            set
            {
                *(double*)(((byte*)this.pSensor) + 0xa8) = value;
            }
        }

        /// <summary>
        /// Read-only double at 0xb8 (184); it has no setter and CopyFrom does not copy it.
        /// </summary>
        public unsafe double UserFactor
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 0xb8);
            }
        }

        /// <summary>
        /// Copies settings from SrcSensor into this sensor, some through properties and the rest as
        /// raw values at matching offsets. SrcSensor must not be null, and both objects need live
        /// pointers. ID and UserFactor stay unchanged.
        /// </summary>
        public unsafe void CopyFrom(Sensor SrcSensor)
        {
            this.Name = SrcSensor.Name;
            this.Serial = SrcSensor.Serial;
            // Reads the source's raw int at 0x10 instead of its BaseUnit property; the value is
            // the same.
            this.BaseUnit = (Sensor.SensorBaseUnits)(*(int*)(((byte*)SrcSensor.pSensor) + 0x10));
            this.UserUnitString = SrcSensor.UserUnitString;
            *((bool*)(((byte*)this.pSensor) + 20)) = *((bool*)(((byte*)SrcSensor.pSensor) + 20));
            this.IconID = (Sensor.SensorIcons)(*(int*)(((byte*)SrcSensor.pSensor) + 0x18));
            // The count is copied before the loop below, which reads it back from this object, so
            // the loop runs once for each source entry. For example, a source count of 3 copies
            // indices 0, 1 and 2.
            this.RayQualitiesCount = *(int*)(((byte*)SrcSensor.pSensor) + 0x70);
            this.RayQualityIndex = *(int*)(((byte*)SrcSensor.pSensor) + 0x6c);
            this.StandardRayQualityIndex = *(int*)(((byte*)SrcSensor.pSensor) + 0x68);
            int index = 0;
            while (index < *(int*)(((byte*)this.pSensor) + 0x70))
            {
                // For each index, the factor is copied through GetFactor and SetFactor, and the
                // indexer value is copied separately.
                this.SetFactor(index, SrcSensor.GetFactor(index));
                this[index] = SrcSensor[index];
                index++;
            }
            this.LimitMeas = *(double*)(((byte*)SrcSensor.pSensor) + 120);
            this.LimitPulse = SrcSensor.LimitPulse;
            this.LimitTimeFilter = *(double*)(((byte*)SrcSensor.pSensor) + 144);
            this.LimitPulseWidth = *(int*)(((byte*)SrcSensor.pSensor) + 136);
            this.UseDisplayUnit = *((bool*)(((byte*)SrcSensor.pSensor) + 0x98));
            this.DisplayUnitFactor = *(double*)(((byte*)SrcSensor.pSensor) + 160);
            this.DisplayUnitAdditive = *(double*)(((byte*)SrcSensor.pSensor) + 0xa8);
            // DisplayUnit is the last value copied through a property; the lines after it copy raw
            // values at the same offsets in both blocks, taking byte 0xc2 through the source's
            // HideTimeBaseOnRate getter.
            this.DisplayUnit = SrcSensor.DisplayUnit;
            *(((int*)(((byte*)this.pSensor) + 200))) = *(int*)(((byte*)SrcSensor.pSensor) + 200);
            *((bool*)(((byte*)this.pSensor) + 198)) = *((bool*)(((byte*)SrcSensor.pSensor) + 198));
            *((bool*)(((byte*)this.pSensor) + 204)) = *((bool*)(((byte*)SrcSensor.pSensor) + 204));
            *((double*)(((byte*)this.pSensor) + 208)) = *(double*)(((byte*)SrcSensor.pSensor) + 208);
            *((double*)(((byte*)this.pSensor) + 216)) = *(double*)(((byte*)SrcSensor.pSensor) + 216);
            *((bool*)(((byte*)this.pSensor) + 0xc5)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xc5));
            *((bool*)(((byte*)this.pSensor) + 0xe0)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xe0));
            *(((int*)(((byte*)this.pSensor) + 0xe4))) = *(int*)(((byte*)SrcSensor.pSensor) + 0xe4);
            *((bool*)(((byte*)this.pSensor) + 0xc0)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xc0));
            *((bool*)(((byte*)this.pSensor) + 0xc1)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xc1));
            *((bool*)(((byte*)this.pSensor) + 0xc2)) = SrcSensor.HideTimeBaseOnRate;
            *((bool*)(((byte*)this.pSensor) + 0xc3)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xc3));
            *((bool*)(((byte*)this.pSensor) + 0xc4)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xc4));
            *((bool*)(((byte*)this.pSensor) + 0xe1)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xe1));
            *((bool*)(((byte*)this.pSensor) + 0xe2)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xe2));
            *((bool*)(((byte*)this.pSensor) + 0xe8)) = *((bool*)(((byte*)SrcSensor.pSensor) + 0xe8));
        }

        /// <summary>
        /// Builds a new list on every get, so callers can change it without affecting other
        /// callers. Entries follow the enum order, so for codes 0 to 10 the list index equals the
        /// code: index 6 holds "cd/m²" with UnitLuminance = 6. UnitUser sits at index 11 although
        /// its code is 99, so look entries up by ID, not by index.
        /// </summary>
        public static List<Sensor.BaseUnitInfo> BaseUnitList
        {
            get
            {
                List<BaseUnitInfo> list = new List<BaseUnitInfo> {
                    new BaseUnitInfo("T", Sensor.SensorBaseUnits.UnitCount),
                    new BaseUnitInfo("C", Sensor.SensorBaseUnits.UnitCharge),
                    new BaseUnitInfo("Gy", Sensor.SensorBaseUnits.UnitDose),
                    new BaseUnitInfo("V", Sensor.SensorBaseUnits.UnitVoltage),
                    new BaseUnitInfo("m", Sensor.SensorBaseUnits.UnitMetric),
                    new BaseUnitInfo("g", Sensor.SensorBaseUnits.UnitWeight),
                    new BaseUnitInfo("cd/m²", Sensor.SensorBaseUnits.UnitLuminance),
                    new BaseUnitInfo("Gym²", Sensor.SensorBaseUnits.UnitDAP),
                    new BaseUnitInfo("As", Sensor.SensorBaseUnits.UnitAmpereSeconds),
                    new BaseUnitInfo("A", Sensor.SensorBaseUnits.UnitAmpere),
                    new BaseUnitInfo("lux", Sensor.SensorBaseUnits.UnitLight),
                    new BaseUnitInfo("User", Sensor.SensorBaseUnits.UnitUser)
                 };
                return list;
            }
        }

        /// <summary>
        /// One byte at offset 198; CopyFrom copies the same byte directly.
        /// </summary>
        public unsafe bool LegalUse
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 198) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 198)) = value;
            }
        }
        
        /// <summary>
        /// Int at offset 200, cast without a range check, so values other than 0 and 1 come back
        /// unchanged.
        /// </summary>
        public unsafe Sensor.SensorSIScalings SensorSIScaling
        {
            get
            {
                return (Sensor.SensorSIScalings)(*(int*)(((byte*)this.pSensor) + 200));
            }
            set
            {
                *((int*)(((byte*)this.pSensor) + 200)) = (int)value;
            }
        }

        /// <summary>
        /// Flag byte at 204, just after the 4-byte scaling int at 200.
        /// </summary>
        public unsafe bool CheckValidRateRange
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 204) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 204)) = value;
            }
        }
        
        /// <summary>
        /// Double at offset 208; ValidRateRangeEnd follows at 216, and the two bounds are stored
        /// independently as given.
        /// </summary>
        public unsafe double ValidRateRangeStart
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 208);
            }
            set
            {
                *((double*)(((byte*)this.pSensor) + 208)) = value;
            }
        }
        
        /// <summary>
        /// Double at 0xd8 (216), the upper bound paired with ValidRateRangeStart.
        /// </summary>
        public unsafe double ValidRateRangeEnd
        {
            get
            {
                return *(double*)(((byte*)this.pSensor) + 0xd8);
            }
            set
            {
                *((double*)(((byte*)this.pSensor) + 0xd8)) = value;
            }
        }

        /// <summary>
        /// Byte at 197 (0xc5), the last of six adjacent display flags that start at 0xc0.
        /// </summary>
        public unsafe bool DisplayRateOnly
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 197) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 197)) = value;
            }
        }
       
        /// <summary>
        /// Byte at 224 (0xe0); EnableDynamicBackComp and EnableLowLevelBackComp follow at 225 and
        /// 226.
        /// </summary>
        public unsafe bool IgnoreFirmwareBackComp
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 224) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 224)) = value;
            }
        }
       
        public unsafe bool EnableDynamicBackComp
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 225) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 225)) = value;
            }
        }
       
        public unsafe bool EnableLowLevelBackComp
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 226) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 226)) = value;
            }
        }
        
        /// <summary>
        /// Int at offset 0xe4 (228), cast both ways without checking it against SensorTypes.
        /// </summary>
        public unsafe Sensor.SensorTypes SensorType
        {
            get
            {
                return (Sensor.SensorTypes)(*(int*)(((byte*)this.pSensor) + 0xe4));
            }
            set
            {
                *((int*)(((byte*)this.pSensor) + 0xe4)) = (int)value;
            }
        }

        /// <summary>
        /// HideIntegralValue, HideRateValue, HideTimeBaseOnRate, ShowOnlineRateOnly and
        /// HideRateWave are adjacent single bytes at 192 to 196 (0xc0 to 0xc4); each reads as true
        /// for any nonzero byte.
        /// </summary>
        public unsafe bool HideIntegralValue
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 192) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 192)) = value;
            }
        }
        
        public unsafe bool HideRateValue
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 193) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 193)) = value;
            }
        }
        
        public unsafe bool HideTimeBaseOnRate
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 194) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 194)) = value;
            }
        }

        public unsafe bool ShowOnlineRateOnly
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 0xc3) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 0xc3)) = value;
            }
        }

        public unsafe bool HideRateWave
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 0xc4) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 0xc4)) = value;
            }
        }
        
        /// <summary>
        /// Byte at 0xe8 (232); CopyFrom copies it directly.
        /// </summary>
        public unsafe bool MammoDoseSensor
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 0xe8) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 0xe8)) = value;
            }
        }

        /// <summary>
        /// Byte at 0xe9 (233), the highest offset this class uses, which lies inside the 240 bytes
        /// the constructor allocates.
        /// </summary>
        public unsafe bool SuppressNegativeResults
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (*(((byte*)this.pSensor) + 0xe9) != 0);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((bool*)(((byte*)this.pSensor) + 0xe9)) = value;
            }
        }

        // Methods
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both branches end the same way: an owned object gets CSensor_Destruct and then delete,
            // a borrowed one is left alone, and pSensor is cleared.
            if (disposing)
            {
                if (this.OwnCreate)
                {
                    CSensor* native = this.pSensor;
                    if (native != null)
                    {
                        Module1.CSensor_Destruct(native);
                        Module1.delete(native);
                    }
                }
                this.pSensor = null;
            }
            else
            {
                this.ReleaseNative();
            }
        }

        /// <summary>
        /// SuppressFinalize follows Dispose(true), so the runtime does not also finalize this
        /// object. A second call frees nothing, because pSensor is already null.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    public partial class ModuleInfo : IDisposable
    {
        // Nested Types
        public enum AppModes
        {
            /// <summary>
            /// AppMode stores these codes as an int at offset 0xe8 (232).
            /// </summary>
            AppModeOther = 3,
            AppModeBoth = 2,
            AppModeTalbelia = 1,
            AppModeQUALELIA = 0
        }

        public enum ChannelTypes
        {
            ChannelExternal = 1,
            ChannelInternal = 0
        }

        /// <summary>
        /// InitState stores these codes as an int at offset 0x10 (16).
        /// </summary>
        public enum InitStates
        {
            InitStateModule = 2,
            InitStateUser = 1,
            InitStateNone = 0
        }

        /// <summary>
        /// ModuleType stores these codes as an int at offset 12.
        /// </summary>
        public enum ModuleTypes
        {
            ModuleTypeRadMammoMeter = 5,
            ModuleTypeMammoMeter = 4,
            ModuleTypekVMeter = 3,
            ModuleTypeDoseMeter = 2,
            ModuleTypeMultiMeter = 1,
            ModuleTypeOEM = 0
        }

        // Fields
        internal bool OwnCreate;

        /// <summary>
        /// Follows the same ownership rule as Sensor.pSensor: the block is owned when the
        /// parameterless constructor builds it and borrowed otherwise. Accessors read fixed offsets
        /// without testing the pointer for null.
        /// </summary>
        internal unsafe CModuleInfo* pModule;

        // Methods
        internal unsafe ModuleInfo(CModuleInfo* _pModule)
        {
            // The block belongs to the caller, so this wrapper must not outlive it.
            this.OwnCreate = false;
            this.pModule = _pModule;
        }

        /// <summary>
        /// Internal, so only code in this assembly can create a ModuleInfo that owns its block.
        /// </summary>
        internal unsafe ModuleInfo()
        {
            this.OwnCreate = true;
            bool flag = false;
            // Same guarded 240-byte allocation as in Sensor: the block is freed here only if
            // CModuleInfo_Construct throws.
            CModuleInfo* block = (CModuleInfo*)Module1.@new(240u);
            CModuleInfo* cModuleInfoPtrValue;
            try
            {
                if (block != null)
                {
                    cModuleInfoPtrValue = Module1.CModuleInfo_Construct(block);
                }
                else
                {
                    cModuleInfoPtrValue = null;
                }
                flag = true;
            }
            finally
            {
                if (!flag)
                {
                    Module1.delete(block);
                }
            }
            this.pModule = cModuleInfoPtrValue;
        }

        /// <summary>
        /// The wrapper around the object returned by CModuleInfo_CloneWithoutSensors is marked as not
        /// owning it.
        /// </summary>
        public unsafe ModuleInfo CloneWithoutSensors()
        {
            // The source block is passed as this.pModule, so this object must still hold a live
            // pointer.
            ModuleInfo info = new ModuleInfo(Module1.CModuleInfo_CloneWithoutSensors(this.pModule));
            info.OwnCreate = false;
            return info;
        }

        /// <summary>
        /// Read-only int at offset 0, the first field of the block.
        /// </summary>
        public unsafe int Version
        {
            get
            {
                return *(int*)this.pModule;
            }
        }

        public unsafe ModuleInfo.ModuleTypes ModuleType
        {
            get
            {
                return (ModuleInfo.ModuleTypes)(*(int*)(((byte*)this.pModule) + 12));
            }
            set
            {
                *((int*)(((byte*)this.pModule) + 12)) = (int)value;
            }
        }

        public unsafe ModuleInfo.InitStates InitState
        {
            get
            {
                return (ModuleInfo.InitStates)(*(int*)(((byte*)this.pModule) + 0x10));
            }
            set
            {
                *((int*)(((byte*)this.pModule) + 0x10)) = (int)value;
            }
        }

        /// <summary>
        /// CalCount, CalDay, CalMonth and CalYear are read-only ints at 0x1c, 0x20, 0x24 and 40
        /// (0x28), four bytes apart.
        /// </summary>
        public unsafe int CalCount
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 0x1c);
            }
        }

        public unsafe int CalDay
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 0x20);
            }
        }

        public unsafe int CalMonth
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 0x24);
            }
        }

        public unsafe int CalYear
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 40);
            }
        }

        /// <summary>
        /// Read-only int at 0x2c (44), right after CalYear.
        /// </summary>
        public unsafe int ChannelCount
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 0x2c);
            }
        }

        /// <summary>
        /// Read and write int at offset 8, between Version at 0 and ModuleType at 12.
        /// </summary>
        public unsafe int ConfigID
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 8);
            }
            set
            {
                *((int*)(((byte*)this.pModule) + 8)) = value;
            }
        }

        /// <summary>
        /// The work is done entirely in native code. SensorCount and SensorsOnModule are read
        /// straight from the block, so they show whatever this call leaves there.
        /// </summary>
        public unsafe void DeleteAllSensors()
        {
            Module1.CModuleInfo_DeleteAllSensors(this.pModule);
        }

        /// <summary>
        /// Read-only int at offset 120; SensorsOnModule sits 12 bytes later, at 132.
        /// </summary>
        public unsafe int SensorCount
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 120);
            }
        }

        public unsafe int SensorsOnModule
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 132);
            }
        }

        /// <summary>
        /// Int at 0xe8 (232), cast both ways without checking it against AppModes.
        /// </summary>
        public unsafe ModuleInfo.AppModes AppMode
        {
            get
            {
                return (ModuleInfo.AppModes)(*(int*)(((byte*)this.pModule) + 0xe8));
            }
            set
            {
                *((int*)(((byte*)this.pModule) + 0xe8)) = (int)value;
            }
        }
       
        /// <summary>
        /// Read-only int at 0xec (236), the highest offset this class reads: its four bytes end
        /// exactly at 240, the size the constructor allocates.
        /// </summary>
        public unsafe int InitialConfigVersion
        {
            get
            {
                return *(int*)(((byte*)this.pModule) + 0xec);
            }
        }

        // Methods
        protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Explicit disposal calls Free; the finalizer path calls DisposeUnmanaged.
            if (disposing)
            {
                this.Free();
            }
            else
            {
                this.DisposeUnmanaged();
            }
        }

        /// <summary>
        /// SuppressFinalize follows Dispose(true), so the runtime does not also run the finalizer
        /// path for this object.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
