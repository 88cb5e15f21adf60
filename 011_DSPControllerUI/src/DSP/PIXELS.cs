/*
 * Computes the response of a cascade of biquad sections on a COEFF grid. CalculateFilter writes
 * one section's magnitude and phase, and AddFilter folds in another section by adding dB and phase
 * and multiplying linear magnitude. CalculateXOver uses that order for four sections, so the first
 * call overwrites and the rest accumulate. The lists need at least coeff.nrofpoints entries.
 */
using System;
using System.Collections.Generic;

namespace DSP
{
    public class PIXELS
    {
        public List<double> logM = new List<double>();
        public List<double> degPh = new List<double>();
        public List<double> linM = new List<double>();
        public List<double> radPh = new List<double>();

        public PIXELS(int points)
        {
            InitializePixels(points);
        }

        /// <summary>
        /// Growing keeps old entries. An equal or smaller count resets every entry to 0 dB, linear
        /// 1 and zero phase, a state from which AddFilter alone yields one section's response.
        /// </summary>
        public void InitializePixels(int points)
        {
            {
                var count = logM.Count;
                if (count >= points)
                {
                    logM.RemoveRange(points, count - points);
                    linM.RemoveRange(points, count - points);
                    degPh.RemoveRange(points, count - points);
                    radPh.RemoveRange(points, count - points);

                    for (int i = 0; i < points; i++)
                    {
                        logM[i] = 0;
                        linM[i] = 1;
                        degPh[i] = 0;
                        radPh[i] = 0;
                    }
                    return;
                }
                else if (count < points)
                {
                    for (int i = count; i < points; i++)
                    {
                        logM.Add(0);
                        linM.Add(1);
                        degPh.Add(0);
                        radPh.Add(0);
                    }
                }
            }
        }

        public void CalculateFilter(ref DSP.COEFF coeff, ref DSP.FILTERCOEFF filter)
        {
            double a;
            double b;
            double c;
            double d;
            double e;
            double f;
            double g;
            double h;

            for (int i = 0; i < coeff.nrofpoints; i++)
            {
                // a, b are the real and imaginary parts of b0·e^{j2ω} + b1·e^{jω} + b2, and c, d
                // those of e^{j2ω} + a1·e^{jω} + a2. That is H(z) with numerator and denominator
                // both multiplied by e^{j2ω}, which changes neither magnitude nor phase. With b0 =
                // 1 and all else 0, both parts match, giving 0 dB.
                a = filter.b2 + filter.b1*coeff.cos_omega[i] + filter.b0*coeff.cos_2omega[i];
                f = a*a;
                b = filter.b1*coeff.sin_omega[i] + filter.b0*coeff.sin_2omega[i];
                g = b*b;
                c = filter.a2 + filter.a1*coeff.cos_omega[i] + coeff.cos_2omega[i];
                h = c*c;
                d = filter.a1*coeff.sin_omega[i] + coeff.sin_2omega[i];
                e = d*d;
                linM[i] = Math.Sqrt((f + g)/(h + e));
                // 10·log10 of the squared-magnitude ratio is the gain in dB, equal to
                // 20·log10(linM).
                logM[i] = 10*Math.Log10((f + g)/(h + e));

                if (radPh != null)
                {
                    radPh[i] = Math.Atan2(b, a) - Math.Atan2(d, c);
                }
                if (degPh != null)
                {
                    degPh[i] = 57.29577951308232*(Math.Atan2(b, a) - Math.Atan2(d, c));
                    // A difference of two atan2 angles lies in (−360°, 360°), so one ±360 step
                    // brings it into [−180°, 180°].
                    if (degPh[i] > 180)
                    {
                        degPh[i] = degPh[i] - 360;
                    }
                    else if (degPh[i] < -180)
                    {
                        degPh[i] = degPh[i] + 360;
                    }
                }
            }
        }

        public void AddFilter(ref DSP.COEFF coeff, ref DSP.FILTERCOEFF filter)
        {
            double a;
            double b;
            double c;
            double d;
            double e;
            double f;
            double g;
            double h;

            for (int i = 0; i < coeff.nrofpoints; i++)
            {
                a = filter.b2 + filter.b1*coeff.cos_omega[i] + filter.b0*coeff.cos_2omega[i];
                f = a*a;
                b = filter.b1*coeff.sin_omega[i] + filter.b0*coeff.sin_2omega[i];
                g = b*b;
                c = filter.a2 + filter.a1*coeff.cos_omega[i] + coeff.cos_2omega[i];
                h = c*c;
                d = filter.a1*coeff.sin_omega[i] + coeff.sin_2omega[i];
                e = d*d;
                // radPh is summed without wrapping, while degPh is wrapped after each addition.
                linM[i] = linM[i]*Math.Sqrt((f + g)/(h + e));
                logM[i] = logM[i] + 10*Math.Log10((f + g)/(h + e));

                if (radPh != null)
                {
                    radPh[i] = radPh[i] + (Math.Atan2(b, a) - Math.Atan2(d, c));
                }
                if (degPh != null)
                {
                    degPh[i] = degPh[i] + 57.29577951308232*(Math.Atan2(b, a) - Math.Atan2(d, c));
                    // The stored value is within ±180° and the added term within ±360°, so one
                    // ±360 step suffices.
                    if (degPh[i] > 180)
                    {
                        degPh[i] = degPh[i] - 360;
                    }
                    else if (degPh[i] < -180)
                    {
                        degPh[i] = degPh[i] + 360;
                    }
                }
            }
        }

        public void CalculateXOver(ref DSP.COEFF coeff, ref DSP.XOVER xover)
        {
            CalculateFilter(ref coeff, ref xover.filter1);
            AddFilter(ref coeff, ref xover.filter2);
            AddFilter(ref coeff, ref xover.filter3);
            AddFilter(ref coeff, ref xover.filter4);
        }
    }
}
