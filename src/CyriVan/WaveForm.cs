/*
 * Holds sampled data for several channels in fixed-capacity double arrays, tracks running minimum
 * and maximum per channel and overall, derives rounded axis scales, and turns samples into pixel
 * point arrays for drawing. Values go in through SetValue, which only writes below the current
 * entry count, so that count must be raised first, as Resample does for its result.
 * RecalcScaleMaxMin must run after the data changes to fill the scale fields the drawing methods
 * read; until then ScaleMax is -1 and most drawing paths fall back to a scale of 1. An enumerator
 * yields one sample across all channels per step, and the exception classes write a log entry each
 * time one is constructed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime;
using System.Runtime.CompilerServices;
using CyriVan;

namespace CyriVan
{
	/// <summary>
	/// Enumeration goes through WaveFormEnumerator, which yields one double array per sample index,
	/// with one entry per channel.
	/// </summary>
	public class WaveForm:IEnumerable
	{
		/// <summary>
		/// One array per channel, each MaxWaveEntryCount long; only the first _WaveEntryCount
		/// entries of each hold written data.
		/// </summary>
		unsafe internal double[][] _Wave;
        private int _ChannelCount;
        /// <summary>
        /// Capacity of each channel array, as opposed to _WaveEntryCount, the number of entries in
        /// use.
        /// </summary>
        private UInt32 _MaxWaveEntryCount;
		private UInt32 _WaveEntryCount;
		private double _TimeIntervall;
		private double _StartTime;
		private string _UnitString;
		private double _Smoothing;
		/// <summary>
		/// Min, max and the scale fields use -1 to mean nothing recorded yet; Reset restores that
		/// state.
		/// </summary>
		private double _Min;
		private double _Max;
		/// <summary>
		/// Filled only through set_ChannelScaleMax and the ChannelScaleInterval indexer, which can
		/// only raise these overall values.
		/// </summary>
		private double _ScaleMax;
		private double _ScaleInterval;
        private double[] _ChannelMin;
        private double[] _ChannelMax;
        private double[] _ChannelScaleMax;
        private double[] _ChannelScaleInterval;
		
		/// <summary>
		/// All four arguments are checked before anything is stored, so a bad argument throws and
		/// no object is built.
		/// </summary>
		public WaveForm(int ChannelCount,UInt32 MaxWaveEntry,double TimeIntervall,string UnitString)
		{
            if (ChannelCount <= 0)
                throw new WaveFormException("Wrong channel count");

			if(MaxWaveEntry==0)
				throw new WaveFormException("Wrong wave length");

			if(TimeIntervall<=0)
				throw new WaveFormException("TimeIntervall parameter error");

			if(UnitString==null)
				throw new WaveFormException("UnitString parameter error");

            _ChannelCount = ChannelCount;
			_MaxWaveEntryCount=MaxWaveEntry;
			_TimeIntervall=TimeIntervall;	
			_UnitString=UnitString;
			_Smoothing=0.5;
			_WaveEntryCount=0;
			_StartTime=0;
			_Min=-1;
			_Max=-1;
			_ScaleMax=-1;
			_ScaleInterval=-1;
            _ChannelMin = null;
            _ChannelMax = null;
            _ChannelScaleMax = null;
            _ChannelScaleInterval = null;

			// Reset reads _ChannelCount and writes the per-channel arrays, so it must run after
			// they are allocated; any allocation failure is rethrown as a WaveFormException.
			try 
			{
                _ChannelMin = new double[ChannelCount];
                _ChannelMax = new double[ChannelCount];
                _ChannelScaleMax = new double[ChannelCount];
                _ChannelScaleInterval = new double[ChannelCount];
				_Wave=new double[ChannelCount][];
                for (int i=0;i<_ChannelCount;i++ )
                    _Wave[i]=new double[_MaxWaveEntryCount];
				this.Reset();
			}
			catch(Exception e)
			{
				throw new WaveFormException("Memory Exception",e);
			}
		}

		public UInt32 MaxWaveEntryCount{
			get{return _MaxWaveEntryCount;}
			// Reallocating drops all samples, resets the count to 0 and the min, max and scale
			// values to -1.
			set{
				if(value==0)
					throw new WaveFormException("memory size error");
				_MaxWaveEntryCount=value;
				try
				{
					_Wave=new double[ _ChannelCount][];
					for(int c=0;c<_ChannelCount;c++)
						_Wave[c]=new double[_MaxWaveEntryCount];
					this.Reset();
				}
				catch(Exception e)
				{
					throw new WaveFormException("Memory Exception",e);
				}
			}
		}

        public int ChannelCount
        {
            get { return _ChannelCount; }
        }


        public UInt32 WaveEntryCount
		{
			get{return _WaveEntryCount;}
			// Growing past capacity goes through the MaxWaveEntryCount setter, which reallocates
			// and resets. Raising the count from 100 to 500 on a capacity of 200 therefore
			// discards all samples and leaves 500 zero entries.
			internal set
			{
				if(value>_MaxWaveEntryCount)
				{
					this.MaxWaveEntryCount = value;
				}
				_WaveEntryCount=value;
			}
		}

		// zeit zwischen zwei Werten in Sekunden
		public double TimeIntervall
		{
			get{return _TimeIntervall;}
		}

		public double StartTime
		{
			get{return _StartTime;}
			set{_StartTime=value;}
		}

		public string UnitString
		{
			get{return _UnitString;}
		}

		// smooth factor, from 0 to 1
		public double Smoothing
		{
			get
			{
				return _Smoothing;
			}
			set
			{
				// Both ends are accepted. With 1 each drawn point is the plain scaled sample. With
				// 0 the filter output stays 0, so every point lands at MaxHeight.
				if(!(value<0) && !(value>1))
					_Smoothing=value;
				else
					throw new WaveFormException("Smoothing factor only between 0 and 1.");
			}
		}

        /// <summary>
        /// Returns the live arrays, so writes through them skip the min and max tracking. After a
        /// capacity change the returned reference no longer belongs to this wave.
        /// </summary>
        unsafe public double[][] GetInnerArray()
        {
            return _Wave;
        }
		
		public double[] GetValue(UInt32 ValueIndex)
		{
            double[] retval;
            UInt32 wwl;

            wwl = _WaveEntryCount;

            // This check must come first, because with a count of 0, wwl-1 wraps around to
            // UInt32.MaxValue and the index check below would pass.
            if (wwl==0)
                throw new WaveFormException("wave is empty");

            if(ValueIndex>wwl-1)
				throw new WaveFormException("ValueIndex parameter error");

			try 
			{
				retval =new double[_ChannelCount];
                for (int c = 0; c < _ChannelCount; c++)
                    retval[c]=_Wave[c][ValueIndex];
				return retval;
			}
			catch(Exception e)
			{
				throw new WaveFormException("",e);
			}
		}

        /// <summary>
        /// Only a negative channel index is rejected here; an index at or above ChannelCount fails
        /// in the array access and comes out as a WaveFormException with an empty message.
        /// </summary>
        public double GetValue(int ChannelIndex,UInt32 ValueIndex)
        {
            UInt32 wwl;

            if (ChannelIndex < 0)
                throw new WaveFormException("ChannelIndex parameter error");

            wwl = _WaveEntryCount;

            if (wwl == 0)
                throw new WaveFormException("wave is empty");

            if (ValueIndex > wwl - 1)
                throw new WaveFormException("ValueIndex parameter error");

            try
            {
                return _Wave[ChannelIndex][ValueIndex];
            }
            catch (Exception e)
            {
                throw new WaveFormException("", e);
            }
        }

		// fill one value into the list
        public void SetValue(int ChannelIndex, UInt32 ValueIndex, double Value)
		{
            // Only overwrites entries below the current count and cannot extend the wave; callers
            // raise WaveEntryCount first.
            UInt32 wwl;

            if ((ChannelIndex < 0) || (ChannelIndex >= _ChannelCount))
                throw new WaveFormException("ChannelIndex parameter error");

            wwl = _WaveEntryCount;

            if (wwl == 0)
                throw new WaveFormException("wave is empty");

            if (ValueIndex > wwl - 1)
                throw new WaveFormException("ValueIndex parameter error");

			try 
			{
                _Wave[ChannelIndex][ValueIndex] = Value;
				
				// min/max
                if (_ChannelMin[ChannelIndex] == -1)
                    _ChannelMin[ChannelIndex] = Value;
                else if (Value < _ChannelMin[ChannelIndex])
                    _ChannelMin[ChannelIndex] = Value;

				if(_Min==-1)
					_Min=Value;
				else if(Value<_Min)
					_Min=Value;

                // The maximum starts at -1, so it only moves once a value above -1 is written;
                // with all samples at -5 the channel maximum stays -1.
                if (Value > _ChannelMax[ChannelIndex])
                    _ChannelMax[ChannelIndex] = Value;
				if(Value>_Max)
					_Max=Value;
			}
			catch(Exception e)
			{
				throw new WaveFormException("",e);
			}
		}

		// return the value specified by the value index
		public double [] op_Subscript(UInt32 ValueIndex)
		{
			// Same checks and exceptions as GetValue, and it returns a new array holding that
			// sample from every channel.
			return GetValue(ValueIndex);
		}

		// set all the data to 0;
		// but no memory is cleared!
		public void Reset()
		{
			// Only the count and statistics change; the channel arrays keep their old contents and
			// capacity.
			_WaveEntryCount=0;

            for (int i = 0; i < _ChannelCount; i++)
            {
                _ChannelMin[i] = -1;
                _ChannelMax[i] = -1;
                _ChannelScaleMax[i] = -1;
                _ChannelScaleInterval[i] = -1;
            }
            
            _Min = -1;
			_Max=-1;
			_ScaleMax=-1;
			_ScaleInterval=-1;

		}

		/// <summary>
		/// Builds a new wave with NewWidth entries covering the inclusive range
		/// StartIndex..StopIndex. Each output value sums the input samples in one window, each
		/// weighted by the fraction of it the window covers. The result is not divided by the
		/// window width, so a constant input c gives about c*resample_delta.
		/// </summary>
		unsafe public WaveForm Resample(int StartIndex,int StopIndex,int NewWidth)
		{
			UInt32 np;
			np=_WaveEntryCount;
			if(np==0)
				throw new WaveFormException("wave is empty");

			if(StartIndex<0)
				throw new WaveFormException("StartIndex parameter error");

			// StartIndex above StopIndex is not rejected here: dist becomes 0 or less, the new
			// interval is not positive, and the WaveForm constructor throws.
			if(StopIndex<=0)
				throw new WaveFormException("StopIndex parameter error");

			if(StopIndex>np-1)
				throw new WaveFormException("StopIndex parameter error");

			if(NewWidth<=0)
				throw new WaveFormException("NewWidth parameter error");

			int dist;
			dist=StopIndex-StartIndex+1;

			// Example: StartIndex 0, StopIndex 9, NewWidth 4 gives dist 10 and an interval 2.5
			// times the source interval.
			double TimeIntervall = _TimeIntervall*dist / NewWidth;
			// Capacity is twice NewWidth. The count is set directly below so that SetValue accepts
			// every output index.
			WaveForm retval = new WaveForm(  _ChannelCount, (UInt32)(NewWidth<<1),TimeIntervall, _UnitString);
			// The result starts at the time of its first source sample.
			retval._StartTime=_TimeIntervall*StartIndex + _StartTime;
			retval._WaveEntryCount = (UInt32)NewWidth;

			double start;
			double stop;
			double mean;
			double delta;
			double tmp;
			double resample_delta;
			int istart;
			int istop;

			// Window width in source samples. With dist 10 and NewWidth 4 the windows are [0,2.5),
			// [2.5,5), [5,7.5) and [7.5,10).
			resample_delta = (double)dist / (double)NewWidth;

            for (int channelIndex = 0; channelIndex < _ChannelCount; channelIndex++)
            {
                start = StartIndex;
                int wpos = 0;
                // Windows start at StartIndex and advance by resample_delta until they pass
                // StartIndex + dist - 1 or NewWidth values are written.
                while (start < StartIndex + dist - 1)
                {
                    stop = start + resample_delta;
                    istart = (int)System.Math.Floor(start);
                    istop = (int)System.Math.Floor(stop);
                    delta = istop - istart;

                    mean = 0;
                    if (delta == 0)
                    {
                        // The window lies inside one sample, so that sample is weighted by the
                        // full window width.
                        mean = _Wave[channelIndex][(int)System.Math.Floor(start)] * resample_delta;
                    }
                    else if (delta == 1)
                    {
                        // First partial sample weighted by the part from start to its upper edge,
                        // plus the last sample weighted by the part below stop. For the window
                        // [5,7.5) this step gives w5 plus 0.5 times w7.
                        tmp = (System.Math.Floor(start + 1) - start) * _Wave[channelIndex][(int)System.Math.Floor(start)];

                        mean = tmp + (stop - System.Math.Floor(stop)) * _Wave[channelIndex][(int)System.Math.Floor(stop)];
                    }
                    else if (delta >= 2)
                    {
                        tmp = (System.Math.Floor(start + 1) - start) * _Wave[channelIndex][(int)System.Math.Floor(start)];

                        mean = tmp + (stop - System.Math.Floor(stop)) * _Wave[channelIndex][(int)System.Math.Floor(stop)];

                        // Adds whole interior samples; for [0,2.5) the total is w0 + w1 + 0.5
                        // times w2.
                        for (int i = 0; i < delta - 1; i++)
                            mean = mean + _Wave[channelIndex][(int)System.Math.Floor(start + 1) + i];
                    }

                    // SetValue also builds the result's min and max, but its scale fields stay -1
                    // until RecalcScaleMaxMin is called on it.
                    retval.SetValue(channelIndex, (UInt32)wpos, mean);

                    start = start + resample_delta;
                    if (++wpos >= NewWidth)
                        break;
                }
            }

			return retval;
		}

        /// <summary>
        /// Multiplies every sample of one channel by a finite positive factor and rebuilds that
        /// channel's statistics and the scales.
        /// </summary>
        public void ScaleChannel(int channelIndex, double scaleFactor)
        {
            if ((channelIndex < 0) || (channelIndex >= _ChannelCount))
                throw new WaveFormException("channel index error");

            if ((double.IsInfinity(scaleFactor) != false)
                || (double.IsNaN(scaleFactor) != false)
                || (scaleFactor <= 0))
                throw new WaveFormException("scale factor error");
            
            // The channel min and max are set back to unset so that SetValue rebuilds them from
            // the scaled values. The overall Min and Max are not cleared, so they only widen.
            if (_WaveEntryCount > 0)
            {
                _ChannelMin[channelIndex] = -1;
                _ChannelMax[channelIndex] = -1;
                // The overall scale values can only be raised by their setters, so they are
                // cleared here; otherwise a larger value from before the scaling would remain.
                _ScaleMax = -1;
                _ScaleInterval = -1;
                for (uint i = 0; i < _WaveEntryCount; ++i)
                    SetValue(channelIndex, i, _Wave[channelIndex][i] * scaleFactor);
                RecalcScaleMaxMin();
            }
        }

        /// <summary>
        /// For each channel, picks a tick interval of 1 or 2 times a power of ten from the channel
        /// maximum and rounds the maximum up to a multiple of it. A channel maximum of zero or
        /// below gives 0 for both values.
        /// </summary>
        public void RecalcScaleMaxMin()
        {
            if (_WaveEntryCount > 0)
            {
                int i;
                double Interval;
                int ChannelCount = _ChannelCount;
                for (i = 0; i < ChannelCount; ++i)
                {
                    Interval = 0;
                    double channelMax = _ChannelMax[i];
                    double tmpScaleMax = 0;

                    if (channelMax > 0)
                    {
                        double Log = System.Math.Log10(channelMax);
                        // Example: a maximum of 370 gives log 2.568, so flog is 2 and fln is
                        // 0.568. Since 10 to the fln is 3.7, which is at most 5, the interval is
                        // 100 and the scale maximum is 400.
                        int flog = (int)System.Math.Floor(Log);
                        double fln = Log - flog;
                        // An exact power of ten is moved down one decade. For 100, flog becomes 1
                        // and fln becomes 1, so 10 to the fln is 10, which is above 5, and the
                        // interval is 20; the scale maximum is then ceil(5)*20 = 100.
                        if (fln == 0)
                        {
                            flog--;
                            fln = fln + 1;
                        }

                        if (System.Math.Pow(10, fln) > 5)
                        {
                            // For example, 800 gives 10 to the fln of 8, so the interval is 200
                            // and the scale maximum is ceil(4)*200 = 800.
                            Interval = System.Math.Pow(10, flog) * 2;
                        }
                        else
                            Interval = System.Math.Pow(10, flog);

                        tmpScaleMax = System.Math.Ceiling(channelMax / Interval) * Interval;
                    }

                    // These setters also raise the overall ScaleMax and ScaleInterval whenever a
                    // channel exceeds them.
                    this.set_ChannelScaleMax(i, tmpScaleMax);

                    this[i] = Interval;
                }
            }
        }

		/// <summary>
		/// Uses the overall ScaleMax as a fixed scale; before RecalcScaleMaxMin has run this value
		/// is -1, so the result is a flat line and false.
		/// </summary>
		public bool GetDrawPoints(ref Point[] MyPoints,int ChannelIndex,int MaxHeight)
		{
			return GetDrawPoints(ref MyPoints, ChannelIndex, MaxHeight, _ScaleMax, WaveForm.YScaleModes.FixScale);
		}

		/// <summary>
		/// Maps one channel to screen points with y growing downward: sample times MaxHeight/scale,
		/// passed through an exponential smoothing filter and subtracted from MaxHeight. MyPoints
		/// is passed by ref and is replaced when its length differs from the entry count.
		/// </summary>
		unsafe public bool GetDrawPoints(ref Point[] MyPoints,
            int ChannelIndex,
            int MaxHeight,
            double OwnScaleMax,
            YScaleModes ScaleMode)
		{
            double destHeight;
			double value;
            UInt32 wwl;
            double[] wData;
            
            if (MaxHeight <= 0)
                throw new WaveFormException("parameter error");

            // A negative ChannelIndex is not caught here; it fails later at the array access.
            if (ChannelIndex >= _ChannelCount)
                throw new WaveFormException("parameter error");

			// The array is allocated before the empty check, so an empty wave turns a null array
			// into a zero-length one.
			if(MyPoints==null)
				MyPoints=new Point[_WaveEntryCount];

            wwl = _WaveEntryCount;
            // Unlike the scale check below, a non-positive OwnScaleMax gives a flat line and
            // false here, even in AutoScale mode.
            if ((_ChannelCount <= 0) || (wwl == 0) || (OwnScaleMax <= 0))
            {
                ResetPointList(MyPoints,MaxHeight);
                return false;
            }

            double tmpScaleMax;
            // AutoScale takes the wave's ScaleMax, FixScale takes OwnScaleMax, and AutoUpScaling
            // takes whichever is larger.
            switch(ScaleMode)
            {
                case YScaleModes.AutoScale:tmpScaleMax = _ScaleMax;break;
                case YScaleModes.FixScale:tmpScaleMax = OwnScaleMax;break;
                case YScaleModes.AutoUpScaling:

                    if (_ScaleMax < OwnScaleMax)
                        tmpScaleMax = OwnScaleMax;
                    else
                        tmpScaleMax = _ScaleMax;
                    break;

                default:tmpScaleMax = 1;break;
            }
            // Applies when AutoScale meets a ScaleMax that has not been computed (-1), so the
            // samples are then drawn at one pixel per unit times MaxHeight.
            if (tmpScaleMax <= 0)
                tmpScaleMax = 1;
                

            destHeight=(double)MaxHeight / tmpScaleMax;
            if (MyPoints.Length != (int)wwl)
                MyPoints = new Point[wwl];
            wData=_Wave[ChannelIndex];
            // Filter: value = sample*s*destHeight + (1-s)*previous. With s 0.5, destHeight 2 and a
            // constant sample of 10, the output goes 10, 15, 17.5 and so on toward 20.
            double tmpDouble = (1.0 - _Smoothing);

            value = 0;

            // prime the filter with the first values in reverse order
            if (wwl > 20)
            {
                // The first 21 samples are run through the filter from index 20 down to 0, so the
                // curve does not climb from 0 at the left edge.
                for (int i = 20; i >= 0; i--)
                    value = wData[i] * _Smoothing * destHeight + tmpDouble * value;
            }

            for (int i = 0; i < (int)_WaveEntryCount; i++)
            {
                value = wData[i] * _Smoothing * destHeight + tmpDouble * value;
                MyPoints[i].X = i;
                MyPoints[i].Y = MaxHeight - (int)value;
                // Points outside the area are pinned one pixel outside it, at MaxHeight+1 below or
                // -1 above.
                if (MyPoints[i].Y > MaxHeight)
                    MyPoints[i].Y = MaxHeight + 1;
                if (MyPoints[i].Y < 0)
                    MyPoints[i].Y = -1;
            }
			return true;
		}
		
		/// <summary>
		/// Fills one point array per channel into MyList, reusing and resizing existing arrays. It
		/// uses the overall ScaleMax, or 1 if that is not positive, and it neither primes nor
		/// clamps the filter.
		/// </summary>
		unsafe public bool GetDrawPoints(ref List<Point[]> MyList,int MaxHeight)
		{
            double destHeight;
			int it;
			double value;
            double[] wData;
            UInt32 wel;
            double tmpDouble;

            if (MaxHeight <= 0)
                throw new WaveFormException("parameter error");

			if(MyList==null)
				MyList=new List<Point[]>();

            if ((_ChannelCount <= 0) || (_WaveEntryCount == 0))
            {
			    // With no data, arrays already in the list become flat lines at MaxHeight and keep
			    // their length.
			    for(it=0;it<MyList.Count;it++)
			    {	
				    ResetPointList(MyList[it], MaxHeight);				
			    }
			    return false;
            }

			double ScaleMax = _ScaleMax;
			if(ScaleMax<=0)
				ScaleMax=1;

            destHeight = (double)MaxHeight / (double)ScaleMax;
			Point [] MyPoints;
            for (int c = 0; c < _ChannelCount; c++)
            {
                // The list grows to the channel count. Extra entries already in a longer list are
                // left untouched.
                if (MyList.Count <= c)
                {
                    MyPoints = new Point[_WaveEntryCount];
                    MyList.Add(MyPoints);
                }
                else
                    MyPoints = MyList[c];

                wel = _WaveEntryCount;
                if (MyPoints.Length != (int)wel)
                {
                    MyPoints = new Point[wel];
                    MyList[c] = MyPoints;
                }
                wData = _Wave[c];
                value = 0;
                tmpDouble = (1.0 - _Smoothing);

                for (it = 0; it < (int)_WaveEntryCount; it++)
                {
                    value = wData[it] * destHeight * _Smoothing + tmpDouble * value;
                    MyPoints[it].X = it;
                    MyPoints[it].Y = MaxHeight - (int)value;
                }

            }
            return true;
		}


        /// <summary>
        /// Returns a new point array for one channel, with the same filter and no priming or
        /// clamping. It returns null when the wave is empty.
        /// </summary>
        unsafe public Point[] GetDrawPoints(int ChannelIndex,int MaxHeight)
        {
            Point[] MyPoints;
            if (MaxHeight <= 0)
                throw new WaveFormException("parameter error");

            int it;
            double destHeight;
            double value;
            UInt32 wwl;
            double[] wData;
            double tmpDouble;
            
            // The channel count is kept as an unsigned value here, so the comparison is done in a
            // wider signed type.
            wwl = (UInt32)_ChannelCount;

            if (ChannelIndex >= wwl)
                throw new WaveFormException("parameter error");

            if (wwl <= 0)
                return null;

            wwl = _WaveEntryCount;
            if (wwl == 0)
                return null;
            
            double ScaleMax = _ScaleMax;
            if (ScaleMax <= 0)
                ScaleMax = 1;


            destHeight = (double)MaxHeight / ScaleMax;
            MyPoints = new Point[wwl];
            tmpDouble = (1.0 - _Smoothing);

            value = 0;
            wData = _Wave[ChannelIndex];
            for (it = 0; it < (int)_WaveEntryCount; it++)
            {
                value = wData[it] * _Smoothing * destHeight + tmpDouble * value;
                MyPoints[it].X = it;
                MyPoints[it].Y = MaxHeight - (int)value;
            }

            return MyPoints;
        }

        /// <summary>
        /// Returns a new list with one filtered point array per channel; the list is empty when the
        /// wave has no data.
        /// </summary>
        public List<Point[]> GetDrawPoints(int MaxHeight)
        {
            if (MaxHeight <= 0)
                throw new WaveFormException("parameter error");

            int it;
            double destHeight;
            double value;
            UInt32 wel;
            double[] wData;
            double tmpDouble;

            List<Point[]> MyList = new List<Point[]>();
            Point[] MyPoints;

            if(_ChannelCount <= 0)
                return MyList;

            wel = _WaveEntryCount;
            if (wel == 0)
                return MyList;
            
            double ScaleMax = _ScaleMax;
            if (ScaleMax <= 0)
                ScaleMax = 1;

            destHeight = (double)MaxHeight / ScaleMax;
            for (int c = 0; c < _ChannelCount; c++)
            {
                MyPoints = new Point[wel];
                MyList.Add(MyPoints);
                value = 0;
                tmpDouble = (1 - _Smoothing);

                wData = _Wave[c];
                wel = _WaveEntryCount;
                for (it = 0; it < wel; it++)
                {
                    value = (double)wData[it] * _Smoothing * destHeight + tmpDouble * value;
                    MyPoints[it].X = it;
                    MyPoints[it].Y = MaxHeight - (int)value;
                    wel = _WaveEntryCount;
                }
            }

            return MyList;
        }
        
        /// <summary>
        /// Maps one channel linearly between the overall Min and Max with no smoothing, so the
        /// lowest overall value lands at y = MaxHeight.
        /// </summary>
        unsafe public bool GetClampDrawPoints(ref Point[] MyPoints,int ChannelIndex,int MaxHeight)
		{
			double destHeight;
			double value;
            UInt32 wwl;
			
			double tmpMax,tmpMin;
			double[] wData;

            if (MaxHeight <= 0)
                throw new WaveFormException("parameter error");

            if (ChannelIndex >= _ChannelCount)
                throw new WaveFormException("parameter error");

			if(MyPoints==null)
				MyPoints=new Point[_WaveEntryCount];

            wwl = _WaveEntryCount;
            if ((_ChannelCount <= 0) || (wwl == 0))
            {
			    ResetPointList(MyPoints, MaxHeight);
			    return false;
            }

			tmpMax=_Max;
			tmpMin=_Min;

			// With mixed signs the range is made symmetric around zero. Example: Min -50, Max 20
			// and MaxHeight 200 give tmpMax 50 and destHeight 2, so -50 maps to y 200, 0 to y 100
			// and 50 to y 0.
			if(tmpMax>0 && tmpMin<0 && Math.Abs(tmpMin)>tmpMax)
				tmpMax=Math.Abs(tmpMin);

			// If all values are at or below zero, the range runs from Min up to 0, so zero is the
			// top edge.
			if(tmpMax<=0)
				tmpMax=0;

			// A zero-width range sets destHeight to 0, so every point is placed at MaxHeight.
			if(((double)tmpMax-tmpMin)<=0)
				destHeight=0;
			else
				destHeight=(double)MaxHeight/((double)tmpMax-tmpMin);

			if(MyPoints.Length!=(int)wwl)
				MyPoints=new Point[wwl];

			wwl = _WaveEntryCount;
			wData = _Wave[ChannelIndex];
			for(UInt32 it=0;it<wwl;it++)
			{
				value=(wData[it]-tmpMin)*destHeight;
				MyPoints[it].X=(int)it;
                MyPoints[it].Y = MaxHeight - (int)value;
			}
			return true;
		}


        /// <summary>
        /// Splits channel 0 into separate point arrays, one for each run of positive scaled values,
        /// and always replaces MyList with a new list. A ScaleMax of 0 is treated as 1; a negative
        /// one throws.
        /// </summary>
        public bool GetkVDrawPoints(ref List<Point[]> MyList, int MaxHeight, double ScaleMax)
        {
            if (MaxHeight<=0)
                throw new WaveFormException("parameter error");

            if (ScaleMax < 0)
                throw new WaveFormException("scale parameter error");

            if(_ChannelCount <= 0)
                return false;

            if (_WaveEntryCount <= 0)
                return false;

            MyList = new List<Point[]>();

            List<Point> MyCurveList;
            
            if (ScaleMax <= 0)
                ScaleMax = 1;

            
            double val;
            double PVal;
            double destHeight;

            
            destHeight = (double)MaxHeight / ScaleMax;


            MyCurveList = new List<Point>();

            PVal=0;
            for (int i = 0; i < _WaveEntryCount; i++) 
			{
                // Values are in pixels here. With MaxHeight 100 and ScaleMax 50, destHeight is 2
                // and a sample of 0.4 becomes 0.8.
                val=_Wave[0][i] * destHeight;
				// A new run begins where the previous scaled value is below 1 and the current one
				// is positive; the run collected so far is stored first.
				if(PVal<1 && val>0)
				{
					if(MyCurveList.Count>0)
					{
						// A run of a single point gets a copy shifted one pixel right, so every
						// stored array has at least two points.
						if(MyCurveList.Count==1)
						{
							Point first=(Point)MyCurveList[0];
							first.X++;
							MyCurveList.Add(first);
						}
						MyList.Add(MyCurveList.ToArray());
						MyCurveList.Clear();
					}					
					Point TMyPoint =new Point(i,MaxHeight-(int)val);
					MyCurveList.Add(TMyPoint);
				}
				// Continues the current run while both the previous and the current scaled value
				// are positive.
				if(PVal>0 && val>0)
				{
					Point TMyPoint =new Point(i,MaxHeight-(int)val);
					MyCurveList.Add(TMyPoint);
				}

				PVal = val;

			}
			if(MyCurveList.Count>0)
			{
				// The last run is closed after the loop; a single point is duplicated in place
				// there, with no shift.
				if(MyCurveList.Count==1)
				{
					Point first=(Point)MyCurveList[0];
					MyCurveList.Add(first);
				}
				MyList.Add(MyCurveList.ToArray());
				MyCurveList.Clear();
			}
			return true;
		}

		/// <summary>
		/// Each call returns a new enumerator positioned before the first sample.
		/// </summary>
		public virtual IEnumerator GetEnumerator()
		{
			return new WaveFormEnumerator(this);
		}
		
		public double get_ChannelMin(int ChannelIndex)
		{
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                return _ChannelMin[ChannelIndex];

            throw new WaveFormException("parameter error");
		}

        internal void set_ChannelMin(int ChannelIndex, double value)
        {
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                _ChannelMin[ChannelIndex] = value;
            else
                throw new WaveFormException("parameter error");
        }

		public double Min
		{
			get{return _Min;}
			internal set{_Min=value;}
		}

		public double get_ChannelMax(int ChannelIndex)
		{
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                return _ChannelMax[ChannelIndex];

            throw new WaveFormException("parameter error");
		}

        internal void set_ChannelMax(int ChannelIndex, double value)
        {
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                _ChannelMax[ChannelIndex] = value;
            else
                throw new WaveFormException("parameter error");
        }

		public double Max
		{
			get{return _Max;}
			internal set{_Max=value;}
		}

        public double get_ChannelScaleMax(int ChannelIndex)
		{
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                return _ChannelScaleMax[ChannelIndex];

            throw new WaveFormException("parameter error");
		}

        internal void set_ChannelScaleMax(int ChannelIndex, double value)
        {
            if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
            {
                // The overall ScaleMax only grows through this setter, which is why ScaleChannel
                // clears it before recomputing.
                if (value > _ScaleMax)
                    _ScaleMax = value;

                _ChannelScaleMax[ChannelIndex] = value;
            }
            else
                throw new WaveFormException("parameter error");
        }
		
		public double ScaleMax
		{
			get{return _ScaleMax;}
			internal set{_ScaleMax=value;}
		}

		public double ScaleInterval
		{
			get{return _ScaleInterval;}
			internal set{_ScaleInterval=value;}
		}

        /// <summary>
        /// IndexerName exposes this indexer as ChannelScaleInterval. It holds each channel's tick
        /// interval from RecalcScaleMaxMin.
        /// </summary>
        [IndexerName("ChannelScaleInterval")]
        public double this[int ChannelIndex]
        {
            get
            {
                if(ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                    return _ChannelScaleInterval[ChannelIndex];

                throw new WaveFormException("parameter error");
            }
            internal set
            {
                if (ChannelIndex < _ChannelCount && ChannelIndex >= 0)
                {
                    // Like ScaleMax, the overall ScaleInterval is raised to the largest channel
                    // interval and never lowered here.
                    if (value > _ScaleInterval)
                        _ScaleInterval = value;
                    _ChannelScaleInterval[ChannelIndex] = value;
                }
                else
                    throw new WaveFormException("parameter error");
                
            }
        }

        public enum YScaleModes
        {
            AutoScale,
            FixScale,
            AutoUpScaling
        }; 
		/// <summary>
		/// Turns an existing array into a flat line along MaxHeight, with X equal to the index; a
		/// null array is ignored.
		/// </summary>
		private void ResetPointList(Point[] MyPoints,int MaxHeight)
		{
            int npoints;
            if (MyPoints != null)
            {
                npoints = MyPoints.Length;
                for (int i = 0; i < npoints; ++i)
                {
                    MyPoints[i].X = i;
                    MyPoints[i].Y = MaxHeight;
                }
            }
		}
	}

	/// <summary>
	/// Walks sample indexes from 0 to WaveEntryCount-1 and returns all channel values for each
	/// index.
	/// </summary>
	public class WaveFormEnumerator : IEnumerator
	{
		private WaveForm _Wave;
		private int _EnumIndex;

		public WaveFormEnumerator(WaveForm Wave)
		{
			if(Wave==null)
				throw new WaveFormException("wave is empty");

			_Wave=Wave;
			_EnumIndex=-1;
		}
		public virtual bool MoveNext()
		{
			if(_Wave.WaveEntryCount==0)
				return false;

			// The count is read again on every call, so samples added during enumeration extend
			// it.
			if(_EnumIndex >= (int)(_Wave.WaveEntryCount-1))
				return false;

			_EnumIndex++;
			return true;
		}
		public virtual void Reset()
		{
			_EnumIndex=-1;
		}
		public virtual Object Current
		{
			// Reading Current before MoveNext casts -1 to UInt32.MaxValue, so GetValue throws.
			get{return _Wave.GetValue((UInt32)_EnumIndex);}
		}
	}

	// WaveForm-Exception family
	public class kVWaveConverterException:Exception
	{
		/// <summary>
		/// Every construction writes an error entry through FileLogger, whether or not the
		/// exception is thrown.
		/// </summary>
		public kVWaveConverterException(string Message,Exception InnerEx):base(Message,InnerEx)
		{
			FileLogger.Write2Log(FileLogger.EntryTypes.Error,0,Source,Message);
		}
		public kVWaveConverterException(string Message):base(Message)
		{
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, Source, Message);
		}
	}

	
	public partial class kVWaveConverter
	{
		// sichert ab das es im Messung ein KV Wave Profil gibt.
		public static bool Convert(ref WaveForm wave,Measurement measurement,DoseSession dosesession,SessionProfile sessionprofile)
		{

			if(measurement==null)
				throw new kVWaveConverterException("measurement parameter error"); 
			if(dosesession==null)
				throw new kVWaveConverterException("dosesession parameter error"); 
			if(sessionprofile==null)
				throw new kVWaveConverterException("session profile parameter error"); 
			
			unsafe
			{
				CMeasurement * pMeasurement = measurement.pNative;
                // A zero byte at this fixed offset in the native measurement makes the call fail;
                // the int at the next offset read below is taken as the entry count.
                if (*(byte*)((byte*)pMeasurement + 645) == 0)
					throw new kVWaveConverterException("no kv wave attached to this measurement");
                int valWaveEntryCount = *(int*)((byte*)pMeasurement+648);

				int startindx = 0;
				int stopindx = valWaveEntryCount-1;
				
				// Converts the whole range 0..count-1 through the overload that takes explicit
				// start and stop indexes.
				return Convert(ref wave, measurement, dosesession, sessionprofile,valWaveEntryCount, startindx, stopindx);
			}
			

		}

		/// <summary>
		/// The private constructor prevents instances; the class is used only through its static
		/// methods.
		/// </summary>
		private kVWaveConverter()
		{}
	}

    // WaveForm-Exception family
    public class RawWaveConverterException : Exception
    {
        /// <summary>
        /// Each construction writes an error entry through FileLogger, as kVWaveConverterException
        /// does.
        /// </summary>
        public RawWaveConverterException(string Message, Exception InnerEx)
            : base(Message, InnerEx)
        {
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, Source, Message);
        }
        public RawWaveConverterException(string Message)
            : base(Message)
        {
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, Source, Message);
        }
    }
}
