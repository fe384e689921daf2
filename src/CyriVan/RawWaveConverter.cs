/*
 * Turns the raw per-channel sample series of a measurement into a fixed number of rate values per
 * rendered channel, then gives each channel a scale, all written into a WaveForm. The short
 * Convert overload reads the sample window from the native record behind measurement.pNative and
 * passes it to the full overload with negative values clamped. The full overload checks the window
 * against bounds held in that record. For each RenderChMap entry it steps through the window at a
 * fractional stride, interpolates stored values and divides each step's change by a time span from
 * the session profile. Finally it rounds each channel's largest value up to a scale maximum.
 */
using System;
using System.Drawing.Drawing2D;


namespace CyriVan
{
  #region RawWaveConverter

    /// <summary>
    /// converts a measurement containing the raw data into something that can be rendered by the report engine
    /// </summary>
    public class RawWaveConverter
    {
        /// <summary>
        /// Private so no instances are created; the converter is used only through its static
        /// Convert methods.
        /// </summary>
        private RawWaveConverter()
        {
        }

        /// <summary>
        /// wave converter class
        /// </summary>
        /// <param name="wave">wave data</param>
        /// <param name="measurement">measurement</param>
        /// <param name="dosesession">dose session</param>
        /// <param name="sessionprofile">session profile</param>
        /// <param name="RenderChMap">render channel map (index:channel)</param>
        /// <returns>bool</returns>
        public static bool Convert(ref WaveForm wave,
                                   Measurement measurement,
                                   DoseSession dosesession,
                                   SessionProfile sessionprofile,
                                   int[] RenderChMap
                                   )
        {
            // Fields of the native measurement record are read by byte offset through a
            // CMeasurement pointer, which needs an unsafe context.
            unsafe
            {
                uint varimin;
                uint varimax;
                uint varibcmax;
                uint varibcmin;
                CMeasurement* cmeasx;

                // These checks make a null argument surface as RawWaveConverterException rather
                // than failing later when measurement.pNative is used.
                if (measurement==null)
                {
                    throw new RawWaveConverterException("measurement parameter error");
                }

                if (dosesession==null)
                {
                    throw new RawWaveConverterException("dosesession parameter error");
                }

                if (sessionprofile==null)
                {
                    throw new RawWaveConverterException("session profile parameter error");
                }

                if (RenderChMap==null)
                {
                    throw new RawWaveConverterException("renderchmap parameter error");
                }

                cmeasx = measurement.pNative;


                // bcmeasbyindex off 16
                varimax=(uint)(*(int*) ((byte *)cmeasx+16));
                // bcmeasbyindex off 12
                varimin=(uint)(*(int*) ((byte *)cmeasx+12));

                // bcmeasbyindex off 12
                varibcmin=(uint)(*(int*) ((byte *)cmeasx+12));
                // The window runs from the int at offset 12 to the int at offset 16, both
                // inclusive. varimin and varibcmin read the same field, so the start index equals
                // the lower bound.
                varibcmax=varimax;
                // Asks for one output entry per sample. With 100 at offset 12 and 199 at offset
                // 16, NewWidth is 100, StartIndex 100 and StopIndex 199, so the full overload gets
                // a stride of (99+1)/100 = 1, and negative rates are clamped to zero.
                return Convert(ref wave,
                               measurement,
                               dosesession,
                               sessionprofile,
                               RenderChMap,
                               (int)(varimax-varimin)+1,
                    (int)varibcmin,
                    (int)varibcmax,
    false);
            }
       }

        /// <summary>
        /// wave converter class
        /// </summary>
        /// <param name="wave">wave data</param>
        /// <param name="measurement">measurement</param>
        /// <param name="dosesession">dose session</param>
        /// <param name="sessionprofile">session profile</param>
        /// <param name="RenderChMap">render channel map (index:channel)</param>
        /// <param name="NewWidth">new wave data width</param>
        /// <param name="StartIndex">wave data start index</param>
        /// <param name="StopIndex">wave data stop index</param>
        /// <param name="allowNegativeValues">allow negative values (true) or completely truncate them (false)</param>
        /// <returns>bool</returns>
        public static bool Convert(ref WaveForm wave,
                                   Measurement measurement,
                                   DoseSession dosesession,
                                   SessionProfile sessionprofile,
                                   int[] RenderChMap,
                                   int NewWidth,
                                   int StartIndex,
                                   int StopIndex,
                                   bool allowNegativeValues)
        {
            unsafe
            {
                int MeasurementWidth;
                int NumChannels;
                uint McEntry;
                int i;
                double d;
                int s;
                double ds;
                int ioff;
                uint McEntryIndex;
                double dblSesItemValue;
                double MultCh;
                double Mult;
                double MultValue;
                double NewMax;

                double tmpY;
                double SubChannelValue;
                double SubCorrectionValue;
                double DoseRateCalcFactor; // non mmWater
                DataStore ds_i;
                double px;
                double ris;

                if (measurement==null)
                {
                    throw new RawWaveConverterException("measurement parameter error");
                }

                if (dosesession==null)
                {
                    throw new RawWaveConverterException("dosesession parameter error");
                }

                if (sessionprofile==null)
                {
                    throw new RawWaveConverterException("session profile parameter error");
                }

                if (RenderChMap==null)
                {
                    throw new RawWaveConverterException("renderchmap parameter error");
                }


                // Span in samples between the window ends; the stride below adds one so that both
                // ends count.
                MeasurementWidth=StopIndex-StartIndex;

                // A non-positive stop index is treated as an empty window: false is returned
                // before any other check, and the wave is left untouched.
                if (StopIndex<=0)
		        {
			        return false;  // nothing found
                }

                // More than five output entries and a span of at least five samples are required.
                if (NewWidth<=5)
                {
                    throw new RawWaveConverterException("new width too small");
		        }

                if (MeasurementWidth<5)
                {
                    throw new RawWaveConverterException("width too small");
                }

                if (StartIndex<0)
                {
                    throw new RawWaveConverterException("startindex parameter error");
                }

                CMeasurement* cmeasx=measurement.pNative;
                uint indexhi, indexlo;

                // bcmeasbyindex off 12
                indexlo=(uint)(*(int*) ((byte *)cmeasx+12));

                // The nested checks require indexlo <= StartIndex < indexhi and StopIndex <=
                // indexhi, with the bounds read from offsets 12 and 20 of the native record. Each
                // failure throws from its matching else branch at the end of the method.
                if (StartIndex >= (int)indexlo)
                {
                    // bcmeasbyindex off 20
                    indexhi=(uint)(*(int*) ((byte *)cmeasx+20));

                    if (StartIndex<(int)indexhi)
                    {
                        if (StopIndex<=(int)indexhi)
                        {
                            if (StopIndex>=StartIndex)
                            {
                                byte bl;


                                // A zero byte at offset 9 makes the conversion throw instead of
                                // reading any samples.
                                bl=*((byte*) ((byte*) cmeasx+9));

                                if (bl==0)
	                            {
		                            throw new RawWaveConverterException("wave data no more existent");
                                }

                                // There is one output channel per RenderChMap entry. Each entry is
                                // the channel index used for dosesession and measurement, and in
                                // the data store it is shifted up by one.
                                NumChannels=RenderChMap.GetLength(0);
			                    if (NumChannels<=0)
			                    {
				                    throw new RawWaveConverterException("channel assignment failure");
			                    }

			
			                    ds_i=dosesession.SessionDataStore;

			


			                    // The wave is sized to NewWidth entries before any SetValue call.
			                    wave.MaxWaveEntryCount=(uint) NewWidth; 
                                wave.WaveEntryCount=(uint) NewWidth; 

			
			                    DoseRateCalcFactor=1; // allways non mmWater !!!!!!!!!!!!!
			
			                    // Stride in samples per output entry. The window 100 to 199
			                    // rendered into 50 entries gives (99+1)/50 = 2, and into 40
			                    // entries gives 2.5.
			                    ds=(double) ( ((double) MeasurementWidth + (double) 1) / (double) NewWidth);

			                    if (ds<=0) 
			                    {
				                    throw new RawWaveConverterException("datawidth error");
			                    }
				
			                    // Divisor that turns a value change over one stride into a rate:
			                    // Intervall / 1,000,000 times the stride, divided again by 60 when
			                    // the rate base is minutes. With Intervall 500000 and ds 2 this is
			                    // 1.0 per second, or about 0.0167 per minute.
			                    SubCorrectionValue=(double) sessionprofile.Intervall / (double ) 1000000 * (double) ds;

			                    if ( sessionprofile.RateBaseTime == SessionProfile.RateBaseTimes.RateBaseTimeMinute )
			                    {
				                    SubCorrectionValue = (double) SubCorrectionValue / 60;
			                    }

			
			                    for (i=0;i<NumChannels;i++)
			                    {
				                    ioff=RenderChMap[i];
				                    // Per-channel multiplier applied to every stored value read
				                    // for this channel.
				                    SubChannelValue=(double) dosesession[ioff];

				
				                    px=(double) StartIndex ;

				                    d=px;
				                    s=(int) System.Math.Floor(d);
				
				                    // Starting baseline is the scaled stored value at StartIndex.
				                    // Each entry is the change from the baseline, and the baseline
				                    // then moves to the value just used.
				                    dblSesItemValue=(double) ds_i.ReadValue((uint) s,ioff+1) *  SubChannelValue;

				                    // Per-channel offset measurement[ioff], scaled by the stride
				                    // so that it matches the length of one step; it is subtracted
				                    // from every step's change.
				                    MultCh=(double) measurement[ioff] * (double) ds * (double) SubChannelValue;

				                    if (NewWidth>1)
				                    {
					                    McEntry=(uint) 0;
					                    // Runs NewWidth-1 times and fills entries 0 to NewWidth-2;
					                    // entry k uses the position StartIndex + (k+1)*ds.
					                    for ( McEntryIndex = (uint) ((int) NewWidth-1);
                                              McEntryIndex != 0; 
                                              McEntryIndex--)
					                    {
                                            px=px+ds;
                                            d=px;
                                            s=(int) System.Math.Floor(d);


						                    // Positions beyond StopIndex are written as 0 without
						                    // reading the store, and the baseline stays where it
						                    // was.
						                    if (s>StopIndex)
						                    {
							                    wave.SetValue(i,McEntry,0);
                                            }
                                            else
						                    {
							                    tmpY=(double) ds_i.ReadValue((uint) s,ioff+1) *  SubChannelValue;
                                                
                                                ris=s;
                                                // When the position falls exactly on a sample, or at
                                                // or past the last sample of the window, no
                                                // interpolation is done, so sample s+1 is never read
                                                // beyond the window.
                                                if ( px == ris || s >= StopIndex ) // exactly same position or end of window
                                                {
                                                    ris = (double) tmpY;
                                                }
                                                else
                                                {
                                                    // Linear interpolation toward sample s+1, where v is
                                                    // the scaled store value. With ds 2.5 from 100, the
                                                    // first position is 102.5, so ris = v102 + (v103 -
                                                    // v102) * 0.5.
                                                    ris = (double) ((double) ds_i.ReadValue((uint) ((uint) s+1),ioff+1) * SubChannelValue - tmpY) * (px - ris) + (double) tmpY;
                                                }


							                    // Change since the previous position, less the
							                    // channel offset for one stride.
							                    MultValue=(double) ris - dblSesItemValue - MultCh;

							                    // Rate for this entry. DoseRateCalcFactor is always
							                    // 1 here, so only SubCorrectionValue changes the
							                    // value.
							                    Mult = (double) MultValue / (double) SubCorrectionValue/ (double) DoseRateCalcFactor; 

							                    if (allowNegativeValues == false) // now scale is truncated at 0, but shows highest scales negative
							                    {
								                    if (Mult < 0)
								                    {
									                    Mult =0;
                                                    }
							                    }

							                    wave.SetValue(i,McEntry,Mult);

							                    // The next baseline is the interpolated value just
							                    // used.
							                    dblSesItemValue = (double) ris;
						                    }
						                    McEntry++;
					                    }
				                    }
                                    // d is reset so that a channel with no positive maximum gets 0
                                    // for both its scale maximum and the value written through the
                                    // indexer.
                                    d = 0;
				                    /* here goes the autoscale calculation for the display */

				                    NewMax=wave.get_ChannelMax(i);
				
				                    if (NewMax <= 0)
				                    {
					                    MultValue=0;
				                    }
				                    else
				                    {
					                    MultValue=(double) System.Math.Log10( NewMax);

					                    // The rounding unit is the power of ten below the maximum,
					                    // doubled when the mantissa exceeds 5, and an exact power
					                    // of ten drops one decade. For 730: mantissa 7.3, unit
					                    // 200, scale 800. For 300: unit 100, scale 300. For 100:
					                    // the fraction 0 becomes 1, giving unit 20 and scale 100.
					                    s=(int) System.Math.Floor(MultValue);
					                    MultCh=(double) MultValue - (double) s;

					                    if ( MultCh == (double) 0 )
					                    {
						                    s=s-1;
						                    MultCh=(double) MultCh + (double) 1;
					                    }

					                    if (((double) System.Math.Pow((double) 10,(double) MultCh)) > (double) 5) 
					                    {
						                    d=(double) System.Math.Pow((double) 10,(double) s) * (double) 2;
					                    }
					                    else
					                    {
						                    d=(double) System.Math.Pow((double) 10,(double) s);
					                    }


					                    // Scale maximum is the channel maximum rounded up to a
					                    // whole multiple of the unit d.
					                    MultValue= (double) (System.Math.Ceiling((double) NewMax / (double) d) * d);
				                    }

				                    wave.set_ChannelScaleMax(i,MultValue); // means give the wave object the space of the scale

				
				                    // The indexer receives the rounding unit d for channel i.
				                    wave[i]=d;
                                }
			                    // Reached only after every mapped channel has been filled and
			                    // scaled.
			                    return true;
		                    }
                            else
                            {
                                throw new RawWaveConverterException("stop index error");
                            }
                        }
                        else
                        {
                            throw new RawWaveConverterException("stop index error");
                        }
                    }
                    else
                    {
                        throw new RawWaveConverterException("start index does not fit");
                    }

                }
                else
                {
                    throw new RawWaveConverterException("start index does not fit");
                }

            }
        }
    }
    #endregion
}
