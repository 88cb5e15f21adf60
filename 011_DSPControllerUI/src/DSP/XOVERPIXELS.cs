/*
 * Keeps two independent response curves, indexed 0 and 1, and fills each from four biquad sections
 * of an XOVER. CalculateXOver writes curve 0 from filter1, then adds filter2, filter21 and
 * filter22; it writes curve 1 from filter3, then adds filter4, filter23 and filter24.
 * CalculateFilter must run first on a curve because it overwrites; AddFilter accumulates dB and
 * phase on top. The response math matches PIXELS, and each list needs at least coeff.nrofpoints
 * entries.
 */
using System;
using System.Collections.Generic;

namespace DSP
{
    public class XOVERPIXELS
    {
        /// <summary>
        /// Each array holds exactly two lists. The f argument of the calculation methods selects
        /// one, so it must be 0 or 1.
        /// </summary>
        public List<double>[] logM = {new List<double>(), new List<double>()};
        public List<double>[] degPh = {new List<double>(), new List<double>()};
        private List<double>[] linM = {new List<double>(), new List<double>()};
        private List<double>[] radPh = {new List<double>(), new List<double>()};

        public XOVERPIXELS(int points)
        {
            InitializePixels(points);
        }

        public void InitializePixels(int points)
        {
            // Both curves are resized alike. An equal or smaller count trims and resets, while a
            // larger count appends zeros and keeps existing entries.
            for (int i = 0; i < 2; i++)
            {
                var count = logM[i].Count;
                if (count >= points)
                {
                    logM[i].RemoveRange(points, count - points);
                    linM[i].RemoveRange(points, count - points);
                    degPh[i].RemoveRange(points, count - points);
                    radPh[i].RemoveRange(points, count - points);

                    for (int j = 0; j < points; j++)
                    {
                        logM[i][j] = 0;
                        // linM is reset to 0 here; CalculateFilter sets it directly
                        // rather than multiplying into it.
                        linM[i][j] = 0;
                        degPh[i][j] = 0;
                        radPh[i][j] = 0;
                    }
                }
                else if (count < points)
                {
                    for (int j = count; j < points; j++)
                    {
                        logM[i].Add(0);
                        linM[i].Add(0);
                        degPh[i].Add(0);
                        radPh[i].Add(0);
                    }
                }
            }
        }

        public void CalculateFilter(ref DSP.COEFF coeff, int f, ref DSP.FILTERCOEFF filter)
        {
            double a;
            double b;
            double c;
            double d;
            double e;
            double g;
            double h;
            double i;

            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                // a, b and c, d are the real and imaginary parts of the e^{j2ω}-scaled numerator
                // and denominator of the section at point k.
                a = filter.b2 + filter.b1*coeff.cos_omega[k] + filter.b0*coeff.cos_2omega[k];
                g = a*a;
                b = filter.b1*coeff.sin_omega[k] + filter.b0*coeff.sin_2omega[k];
                h = b*b;
                c = filter.a2 + filter.a1*coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = c*c;
                d = filter.a1*coeff.sin_omega[k] + coeff.sin_2omega[k];
                e = d*d;
                
                // linM is set directly, like logM below.
                linM[f][k] = Math.Sqrt((g + h)/(i + e));
                logM[f][k] = 10*Math.Log10((g + h)/(i + e));

                if (radPh != null)
                {
                    radPh[f][k] = Math.Atan2(b, a) - Math.Atan2(d, c);
                }
                if (degPh != null)
                {
                    degPh[f][k] = 57.29577951308232*(Math.Atan2(b, a) - Math.Atan2(d, c));
                    // A difference of two atan2 angles lies within (−360°, 360°), so one ±360 step
                    // suffices.
                    if (degPh[f][k] > 180)
                    {
                        degPh[f][k] = degPh[f][k] - 360;
                    }
                    else if (degPh[f][k] < -180)
                    {
                        degPh[f][k] = degPh[f][k] + 360;
                    }
                }
            }
        }

        public void CalculateXOver(ref DSP.COEFF coeff, ref DSP.XOVER xover)
        {
            CalculateFilter(ref coeff, 0, ref xover.filter1);
            AddFilter(ref coeff, 0, ref xover.filter2);
            AddFilter(ref coeff, 0, ref xover.filter21);
            AddFilter(ref coeff, 0, ref xover.filter22);
            // Curve 1 starts from an overwrite, so nothing from curve 0 carries over.
            CalculateFilter(ref coeff, 1, ref xover.filter3);
            AddFilter(ref coeff, 1, ref xover.filter4);
            AddFilter(ref coeff, 1, ref xover.filter23);
            AddFilter(ref coeff, 1, ref xover.filter24);
        }

        public void AddFilter(ref DSP.COEFF coeff, int f, ref DSP.FILTERCOEFF filter)
        {
            double a;
            double b;
            double c;
            double d;
            double e;
            double g;
            double h;
            double i;

            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                a = filter.b2 + filter.b1*coeff.cos_omega[k] + filter.b0*coeff.cos_2omega[k];
                g = a*a;
                b = filter.b1*coeff.sin_omega[k] + filter.b0*coeff.sin_2omega[k];
                h = b*b;
                c = filter.a2 + filter.a1*coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = c*c;
                d = filter.a1*coeff.sin_omega[k] + coeff.sin_2omega[k];
                e = d*d;
                
                // Only logM and the phase lists accumulate here. linM[f] keeps the value
                // CalculateFilter wrote for the curve's first section.
                logM[f][k] = logM[f][k] + 10*Math.Log10((g + h)/(i + e));

                if (radPh != null)
                {
                    radPh[f][k] = radPh[f][k] + (Math.Atan2(b, a) - Math.Atan2(d, c));
                }
                if (degPh != null)
                {
                    degPh[f][k] = degPh[f][k] + 57.29577951308232*(Math.Atan2(b, a) - Math.Atan2(d, c));
                    // The stored value is within ±180° and the added term within ±360°, so one
                    // ±360 step returns it to ±180°. radPh is summed without wrapping.
                    if (degPh[f][k] > 180)
                    {
                        degPh[f][k] = degPh[f][k] - 360;
                    }
                    else if (degPh[f][k] < -180)
                    {
                        degPh[f][k] = degPh[f][k] + 360;
                    }
                }
            }
        }
    }
}
