// Stand-in for the meter's native engine: the exposure script that drives the simulated meter,
// named by the environment variable MAGICMAX_EXPOSURES (no variable: no exposures).
//
// Format: one record a line, '#' starts a comment, values are key=value (times in s):
//   exposure start=0.5 duration=0.2 kV=70 filtration=2.5 ripple=0 pulses=0 width=0 rate3=0.01 rate4=0.005
//     rateN: dose rate of session channel N in its sensor's base unit per s; pulses: pulses in the
//     exposure (0 = continuous), width: pulse width (default half the period); ripple: kV ripple in %.
//   background ch3=200 ch4=100     background counts per second of channel N
//   errors state=0 backcomp=32768  low-level error bits reported by CmdReadErrorState / CmdLowLevelBackComp
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace MagicMaxEngine
{
    internal sealed class Exposure
    {
        public double Start, Duration, kV, Filtration, Ripple, Width;
        public int Pulses;
        public double[] Rate = new double[8];

        /// <summary>Whether the tube emits at time t (s).</summary>
        public bool On(double t)
        {
            if (t < Start || t >= Start + Duration) return false;
            if (Pulses <= 0) return true;
            double period = Duration / Pulses;
            return (t - Start) % period < (Width > 0 ? Width : period / 2);
        }

        public double kVAt(double t)
        {
            return kV * (1 - Ripple / 100 * (0.5 + 0.5 * Math.Sin(2 * Math.PI * 300 * t)));
        }
    }

    internal sealed class Script
    {
        public List<Exposure> Exposures = new List<Exposure>();
        public double[] Background = new double[8];
        public uint StateErrors, BackCompErrors;

        public static Script Load()
        {
            Script script = new Script();
            string file = Environment.GetEnvironmentVariable("MAGICMAX_EXPOSURES");
            if (string.IsNullOrEmpty(file)) return script;
            foreach (string raw in File.ReadAllLines(file))
            {
                string[] tokens = raw.Split('#')[0].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (tokens.Length == 0) continue;
                Dictionary<string, double> v = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase);
                for (int i = 1; i < tokens.Length; i++)
                {
                    string[] kv = tokens[i].Split('=');
                    v[kv[0]] = double.Parse(kv[1], CultureInfo.InvariantCulture);
                }
                Func<string, double> get = k => v.ContainsKey(k) ? v[k] : 0;
                switch (tokens[0].ToLowerInvariant())
                {
                    case "exposure":
                        Exposure e = new Exposure { Start = get("start"), Duration = get("duration"), kV = get("kV"), Filtration = get("filtration"), Ripple = get("ripple"), Pulses = (int)get("pulses"), Width = get("width") };
                        for (int ch = 0; ch < 8; ch++) e.Rate[ch] = get("rate" + ch);
                        script.Exposures.Add(e);
                        break;
                    case "background":
                        for (int ch = 0; ch < 8; ch++) script.Background[ch] = get("ch" + ch);
                        break;
                    case "errors":
                        script.StateErrors = (uint)get("state");
                        script.BackCompErrors = (uint)get("backcomp");
                        break;
                    default:
                        throw new FormatException("exposure script line not understood: " + raw);
                }
            }
            return script;
        }
    }
}
