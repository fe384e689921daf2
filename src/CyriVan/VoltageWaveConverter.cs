/*
 * Resamples a measurement's voltage sample series into channel 0 of a WaveForm with a fixed scale,
 * and defines the exception these conversions raise. The short Convert overload checks a flag byte
 * in the native measurement record, reads the sample count stored beside it and asks for one entry
 * per sample. The full overload checks the window against that count and computes a stride. For
 * each entry it then interpolates between neighbouring samples, copies a sample, or averages the
 * samples the stride covers, depending on whether the stride is below, equal to or above one.
 * GetIntermediateWaveValue does the interpolation.
 */
using System;
using System.Text;

namespace CyriVan
{
    #region voltage wave converter exception

    /// <summary>
    /// exception class for voltage wave conversions
    /// </summary>
    public class VoltageWaveConverterException : Exception 
    {
        /// <summary>
        /// configurable exception with inner exception
        /// </summary>
        /// <param name="Message">exception message</param>
        /// <param name="InnerEx">inner exception</param>
        public VoltageWaveConverterException(string Message, Exception InnerEx)
            : base(Message, InnerEx)
        {
            // Each construction writes an error entry with the Source and message to the file log,
            // whether or not the exception is ever thrown.
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, this.Source, Message);
        }
        
        /// <summary>
        /// configurable exception
        /// </summary>
        /// <param name="Message">exception message</param>
        public VoltageWaveConverterException(string Message)
            : base(Message)
        {
            // Same logging as the other constructor, without an inner exception.
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, this.Source, Message);
        }

    }

    #endregion

    #region copy from converter 2

    /// <summary>
    /// the converter class for voltage values
    /// </summary>
    public class VoltageWaveConverter
    {
        /// <summary>
        /// Private so no instances are created; the converter is used through its static methods.
        /// </summary>
        private VoltageWaveConverter()
        {
        }

        /// <summary>
        /// voltage wave converter class
        /// </summary>
        /// <param name="wave">wave data</param>
        /// <param name="measurement">measurement</param>
        /// <param name="dosesession">dose session</param>
        /// <param name="sessionprofile">session profile</param>
        /// <returns>bool</returns>
        public static bool Convert(ref WaveForm wave,
                                   Measurement measurement,
                                   DoseSession dosesession,
                                   SessionProfile sessionprofile
                                    )
        {
            unsafe
            {

                if (measurement==null)
                {
                    throw new VoltageWaveConverterException("measurement parameter error");
                }

                if (dosesession==null)
                {
                    throw new VoltageWaveConverterException("dosesession parameter error");
                }

                if (sessionprofile==null)
                {
                    throw new VoltageWaveConverterException("session profile parameter error");
                }

                CMeasurement* cmeasx=measurement.pNative;
                uint varimax;
                uint varimin;

                /* check to be sure, that there is some voltage data */

                byte voltageWaveFlag;

                 // A zero byte at offset 656 of the native record means there is no voltage
                 // series; the full overload repeats this check.
                 voltageWaveFlag=*((byte*) cmeasx+656);
                 if (voltageWaveFlag==0)
                 {
                     throw new VoltageWaveConverterException("no kv wave attached to this measurement");
                 }

                 // this seems to be the width !!!!!

                 varimax=(uint) *((int*) ((byte*) cmeasx+660));
                 varimin=0;

                
                // With N read from offset 660, this asks for N entries over samples 0 to N-1. The
                // stride is then N/N, exactly 1, so each sample is copied unchanged.
                return VoltageWaveConverter.Convert(ref wave,
                                                    measurement,
                                                    dosesession,
                                                    sessionprofile,
                                                    (int) varimax - (int) varimin,
                                                    (int) varimin,
                                                    (int) varimax - 1);



            }

        }



        /// <summary>
        /// voltage wave converter class
        /// </summary>
        /// <param name="wave">wave data</param>
        /// <param name="measurement">measurement</param>
        /// <param name="dosesession">dose session</param>
        /// <param name="sessionprofile">session profile</param>
        /// <param name="NewWidth">new wave data width</param>
        /// <param name="StartIndex">wave data start index</param>
        /// <param name="StopIndex">wave data stop index</param>
        /// <returns>bool</returns>
        public static bool Convert(ref WaveForm wave,
                                   Measurement measurement,
                                   DoseSession dosesession,
                                   SessionProfile sessionprofile,
                                   int NewWidth,
                                   int StartIndex,
                                   int StopIndex)
        {
            unsafe
            {

                int MeasurementWidth;

                double ds;
                double d;
                int pos;

                int McEntry;

                double ptemp;
                int entryStep;
                int entryCount;
                int i;
                double MaxPos;

                if (measurement==null)
                {
                    throw new VoltageWaveConverterException("measurement parameter error");
                }

                if (dosesession==null)
                {
                    throw new VoltageWaveConverterException("dosesession parameter error");
                }

                if (sessionprofile==null)
                {
                    throw new VoltageWaveConverterException("session profile parameter error");
                }

                CMeasurement* cmeasx=measurement.pNative;
                int available;
                int width;


                /* check to be sure, that there is some voltage data */

                byte voltageWaveFlag;

                 // The flag is checked before the StopIndex <= 0 early return, so a measurement
                 // without a voltage series throws even for an empty request.
                 voltageWaveFlag=*((byte*) cmeasx+656);
                 if (voltageWaveFlag==0)
                 {
                     throw new VoltageWaveConverterException("no Voltage wave attached to this measurement");
                 }


                 // Sample count that the start and stop indices are checked against.
                 available=*((int*) ((byte*) cmeasx+660));


                // An empty request returns false without touching the wave.
                if (StopIndex<=0)
                {
                    return false;
                }

                // More than three entries and a span of at least three samples are required.
                if (NewWidth<=3)
                {
                    throw new VoltageWaveConverterException("new width too small");
                }

                MeasurementWidth=StopIndex-StartIndex;
                if (MeasurementWidth<3)
                {
                    throw new VoltageWaveConverterException("width too small");
                }

                if (StartIndex<0)
                {
                    throw new VoltageWaveConverterException("startindex parameter error");
                }



				width=available;
				
				if (StartIndex >= width)
				{
				    throw new VoltageWaveConverterException("start index does not fit");
				}
				
				// The stop index must lie strictly below the sample count because interpolation
				// may read the sample after it.
				if (StopIndex>=width)
				{
				    throw new VoltageWaveConverterException("stop index error");
				}
				
				if (StopIndex<StartIndex)
				{
				    throw new VoltageWaveConverterException("stop index error");
				}
				

                wave.MaxWaveEntryCount=(uint) NewWidth;
                wave.WaveEntryCount=(uint) NewWidth;
				
				
				// Stride in samples per output entry, counting both window ends. Samples 0 to 9
				// give 0.25 for 40 entries, 1 for 10 entries and 2.5 for 4 entries.
				ds=(double) ( ((double) MeasurementWidth + (double) 1) / (double) NewWidth);

			    if (ds<=0) 
			    {
				    throw new VoltageWaveConverterException("datawidth error");
			    }
				

				// MaxPos is the offset of the current entry from StartIndex and grows by ds with
				// each entry.
				MaxPos=0;
				
				for (McEntry=0;
				     McEntry < NewWidth;
				     McEntry++)
				{
				    d=(double) StartIndex + MaxPos;
				    pos=(int) System.Math.Floor(d);
				    
				    // pos is the first sample at this entry's position and entryStep is the first
				    // sample at the next entry's position.
				    d=(double) StartIndex + ds + MaxPos;
				    entryStep=(int) System.Math.Floor(d);
				    
				    
				    // Filling stops once the offset passes StopIndex, writing 0 into the previous
				    // entry.
				    if (MaxPos > StopIndex) 
				    {
				        wave.SetValue(0,(uint) (McEntry-1),0);
				        break;
                    }
                    else
                    {
                        ptemp = 0;
				        // With a stride below one, positions fall between samples and are
				        // interpolated, except at the last sample, which has no successor. With
				        // stride 0.25, entry 5 sits at offset 1.25, a quarter of the way from
				        // sample 1 to sample 2.
				        if (ds < 1)
				        {
					        if (pos+1 >= width)
					        {
					            ptemp=measurement.get_VoltageWave(pos);
					        }
					        else
					        {
					            ptemp=GetIntermediateWaveValue(measurement,(double) StartIndex+MaxPos,pos);
					        }
				        }
				        else
                        {
				            // A stride of exactly one copies samples directly; this is the case
				            // the short overload produces.
				            if (ds == 1)
				            {
					            ptemp=measurement.get_VoltageWave(pos);
				            }
                            else
                            {
                                if (ds > 1)
				                {
                                    // A stride above one copies the sample when both positions
                                    // start at the same sample. Otherwise it averages the samples
                                    // from pos up to entryStep.
                                    if ( pos == entryStep)
                                    {
                                        ptemp=measurement.get_VoltageWave(pos);
                                    }
				                    else
				                    {
					                    ptemp = 0;
					                    // The averaged range ends before the next entry's first
					                    // sample; for a step of 2.5 starting at 4.0 it covers
					                    // samples 4 and 5, two values.
					                    entryCount=(int) entryStep-(int) pos;
                                        i = 0;
                                        if (i<entryCount) { 
                                            do
                                            {
                                                ptemp=(double) measurement.get_VoltageWave((int) i+(int) pos)+ptemp;
                                                i++;
                                            }
                                            while (i<entryCount);
                                        }
                                        // Mean of the covered samples; entryCount is at least one
                                        // here because entryStep is above pos.
                                        ptemp=(double) ptemp / (double) entryCount;
                                        

				                    }

				
				                }
                            }
                        }

				
				    }

				
				    // The offset advances before the write, but the value written belongs to the
				    // position computed at the top of this pass.
				    MaxPos=(double) MaxPos+ (double) ds;
				    wave.SetValue(0,(uint) McEntry,(double) ptemp);
                }

			
				// Channel 0 gets a fixed scale maximum of 10 and an indexer value of 4, instead of
				// values derived from the data as in RawWaveConverter.
				wave.set_ChannelScaleMax(0,10) ;
                wave[0]=4;

				
				return true;




            }
        }


        /// <summary>
        /// Linearly interpolates the voltage series at a fractional position from sample posfloor
        /// and the sample after it. A position equal to posfloor returns that sample without
        /// reading the next one. With 2.0 at sample 7 and 3.0 at sample 8, position 7.25 gives
        /// 2.25. The caller skips this method when posfloor+1 reaches the sample count.
        /// </summary>
        private static float GetIntermediateWaveValue(Measurement measurement, double position, int posfloor)
        {
            double post;
            double posd;

            posd=posfloor;

            if (position==posd)
            {
                return measurement.get_VoltageWave(posfloor);
            }

            post=measurement.get_VoltageWave(posfloor);

            // The interpolated double is narrowed to float on return.
            return (float) (
                (measurement.get_VoltageWave(posfloor+1)-post)
                * (position-posd)+post)
                ;
        }

    }
    #endregion
}
