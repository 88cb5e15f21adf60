/*
 * Designs biquad coefficients for equalizer, shelf, pass and allpass sections and evaluates their
 * response on a log-spaced grid from 20 to 20000 Hz. EQ hands its settings to the static FA
 * designers, COEFF caches sin and cos of ω and 2ω for each grid point, and the pixel classes keep
 * per-point magnitude and phase lists. Each section is read as H(z) = (b0 + b1·z⁻¹ + b2·z⁻²)/(1 +
 * a1·z⁻¹ + a2·z⁻²), and each designer writes all five fields. COEFF must be initialized before the
 * response methods run, because they loop over coeff.nrofpoints and need lists at least that long.
 */
using DSP;
using System;
using System.Collections.Generic;

namespace DSP
{
    /// <summary>
    /// Class that provides frequency analysis related functions and constants
    /// </summary>
    
    public class FA
    {
        /// <summary>
        /// Gains arrive in dB, and exp(LN10OVER20·dB) equals 10^(dB/20), the linear amplitude: 6 dB
        /// gives about 1.995 and −6 dB about 0.501. LN10OVER40 gives 10^(dB/40), the square root of
        /// that factor, and only the CONSTANT_Q branch uses it.
        /// </summary>
        public const double LN10OVER20 = 0.115129254;
        public const double LN10OVER40 = 0.057564627324851;
        public const double TWOTIMESPI = 6.283185307179586;
        /// <summary>
        /// MAX_GAIN1 and MAX_GAIN2 are used only in the PROPORTIONAL_Q branch. Their product is 1
        /// to the precision written here.
        /// </summary>
        public const double MAX_GAIN1 = 0.251188643150958;
        public const double MAX_GAIN2 = 3.98107170553497;
        public const double ROOT2 = 1.414213562;

        /// <summary>
        /// Identity section. With b0 = 1 and every other field 0, H(z) = 1, so the response plots
        /// as 0 dB and 0 degrees at every point. EQ uses it for bypass.
        /// </summary>
        public static void Through(ref FILTERCOEFF filter)
        {
            filter.a1 = 0;
            filter.a2 = 0;
            filter.b0 = 1;
            filter.b1 = 0;
            filter.b2 = 0;
        }
        
        /// <summary>
        /// Fills filter for one band type, and any type not named in the switch falls through to
        /// the PEQ formulas. gain is in dB, and freq shares the unit of samplerate. PEQ and
        /// PROPORTIONAL_Q use the bilinear prewarp k = tan(π·freq/samplerate); for example, 1000 Hz
        /// at 48000 gives k ≈ 0.0655.
        /// </summary>
        public static void Parametric(double samplerate, ref FILTERCOEFF filter, double freq, double gain, double quality, FILTERTYPES type)
        {
            switch (type)
            {
                case FILTERTYPES.PEQ:
                default:
                    {
                        double c, b, g2, g, f;
                        double w, k;

                        k = System.Math.Tan(Math.PI / samplerate * freq);
                        g = System.Math.Exp(FA.LN10OVER20 * gain);
                        // quality is multiplied by cos(π·freq/samplerate). This leaves it nearly
                        // unchanged at low frequencies and lowers it toward Nyquist; at
                        // samplerate/4 it becomes 0.707·quality.
                        f = quality * System.Math.Cos(Math.PI / samplerate * freq);

                        // Before the bilinear step the section is (s² + c·s + 1)/(s² + b·s + 1),
                        // whose gain at freq is c/b, and both branches give c/b = g. A cut keeps c
                        // = 1/f and widens the denominator instead, so a −x dB cut is the exact
                        // reciprocal of a +x dB boost.
                        if (g < 1)
                        {
                            c = 1 / f;
                            b = 1 / (f * g);
                        }
                        else
                        {
                            c = g / f;
                            b = 1 / f;
                        }
                        g2 = System.Math.Pow(k, 2);
                        w = (1 + b * k + g2);

                        // At z = 1 both b0+b1+b2 and 1+a1+a2 reduce to 4·k²/w, and at z = −1 both
                        // sums give 4/w. So DC and Nyquist stay at 0 dB whatever the gain.
                        filter.b0 = ((1 + c * k + g2) / w);
                        filter.b1 = ((2 * (g2 - 1)) / w);
                        filter.b2 = ((1 - c * k + g2) / w);
                        // a1 equals b1 because numerator and denominator share the same middle
                        // term 2·(k² − 1).
                        filter.a1 = filter.b1;
                        filter.a2 = ((1 - b * k + g2) / w);
                    }
                    break;
                case FILTERTYPES.PROPORTIONAL_Q:
                    {
                        double c, b, k, kk, q, w, f;

                        k = System.Math.Tan(3.141592653589793 / samplerate * freq);
                        kk = System.Math.Exp(FA.LN10OVER20 * gain);
                        f = quality * System.Math.Cos(Math.PI / samplerate * freq);

                        // Keeps c/b = kk as in PEQ, so the gain at freq is still 10^(gain/20), but
                        // it scales the widths by the fixed constants. For a boost, b =
                        // MAX_GAIN2/(f·kk) grows as the boost gets smaller, which widens the peak,
                        // and the coefficients equal PEQ's when kk equals MAX_GAIN2. For a cut
                        // they equal PEQ's when kk equals MAX_GAIN1.
                        if (kk < 1)
                        {
                            c = kk / f / MAX_GAIN1;
                            b = 1 / (f * MAX_GAIN1);
                        }
                        else
                        {
                            c = MAX_GAIN2 / f;
                            b = MAX_GAIN2 / f / kk;
                        }

                        q = System.Math.Pow(k, 2);

                        w = (1 + b * k + q);

                        filter.b0 = ((1 + c * k + q) / w);
                        filter.b1 = (2 * (q - 1) / w);
                        filter.b2 = ((1 - c * k + q) / w);
                        filter.a1 = filter.b1;
                        filter.a2 = ((1 - b * k + q) / w);
                    }
                    break;
                case FILTERTYPES.CONSTANT_Q:
                    {
                        double k;
                        double g, j, l, f;

                        // Uses the unwarped angle k = 2π·freq/samplerate rather than a tan
                        // prewarp, and g = 10^(gain/40).
                        k = FA.TWOTIMESPI * freq / samplerate;

                        g = System.Math.Exp(gain * FA.LN10OVER40);

                        l = quality * System.Math.Cos(freq * Math.PI / samplerate) / g;

                        j = System.Math.Sin(k) / 2 / l;
                        // l divides by g and j multiplies it back, so j/g =
                        // sin(k)/(2·quality·cos(π·freq/samplerate)) does not depend on gain. The
                        // denominator is therefore the same for every gain and only the numerator
                        // moves. The gain at freq is (j·g)/(j/g) = g², the linear gain
                        // 10^(gain/20).
                        f = 1 + j / g;

                        filter.b0 = (1 + j * g) / f;
                        filter.b1 = -2 * System.Math.Cos(k) / f;
                        filter.b2 = ((1 - j * g)) / f;
                        filter.a1 = filter.b1;
                        filter.a2 = ((1 - j / g) / f);
                    }
                    break;
                case FILTERTYPES.BANDPASS:
                    {
                        double g, s;
                        g = System.Math.Exp(FA.LN10OVER20 * gain);
                        s = System.Math.Sin(Math.PI * freq / samplerate);
                        double w = s + quality;

                        // With b1 = 0 and b2 = −b0 the numerator has zeros at DC and Nyquist.
                        // Dividing through by quality gives α·(1 − z⁻²)/((1 + α) − 2cos ω·z⁻¹ + (1
                        // − α)·z⁻²), with α = s/quality and ω = 2π·freq/samplerate. That form is
                        // exactly 1 at freq, so the peak equals g, and a larger quality narrows
                        // the band.
                        filter.b0 = s / w * g;
                        filter.b1 = 0;
                        filter.b2 = -filter.b0;
                        filter.a1 = -2 * quality * System.Math.Cos(FA.TWOTIMESPI * freq / samplerate) / w;
                        filter.a2 = (quality - s) / w;
                    }
                    break;
                case FILTERTYPES.NOTCH:
                    {
                        double g, s, c, m, n;
                        g = System.Math.Exp(FA.LN10OVER20 * gain);
                        s = System.Math.Sin(Math.PI * freq / samplerate);
                        c = System.Math.Cos(FA.TWOTIMESPI * freq / samplerate);
                        m = quality + s;
                        n = -2 * quality * c;
                        // The numerator q·(1 − 2c·z⁻¹ + z⁻²) has its zeros on the unit circle at
                        // 2π·freq/samplerate, so the response vanishes there. At DC numerator and
                        // denominator both sum to 2q·(1 − c) before g, and at Nyquist both give
                        // 2q·(1 + c). Away from the notch the level is therefore g, not 0 dB.
                        filter.b0 = quality * g / m;
                        filter.b2 = filter.b0;

                        filter.b1 = n * g / m;
                        filter.a1 = n / m;
                        filter.a2 = (quality - s) / m;
                    }
                    break;
            }
        }

        /// <summary>
        /// First-order high shelf. At DC the ratio of sums is g·k/a, and at Nyquist it is g, so the
        /// bottom stays at 0 dB and the top reaches 10^(gain/20). A boost moves the pole corner to
        /// k·g, while a cut keeps the pole at k and moves the zero corner to k/g. Either way g·k/a
        /// works out to 1.
        /// </summary>
        public static void Hishelv6dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
            double a = 0, b;
            double k = System.Math.Tan(Math.PI / samplerate * freq);
            double g = System.Math.Exp(LN10OVER20 * gain);
            if (g < 1)
            {
                a = k;
                k = k / g;
            }
            else
            {
                a = k * g;
            }
            b = a + 1;
            filter.b0 = g * (k + 1) / b ;
            filter.b1 = g * (k - 1) / b;
            filter.a1 = (a - 1) / b;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        /// <summary>
        /// Second-order high shelf with √2 damping in both polynomials. Splitting by sqrt(g) makes
        /// the DC ratio g·k²/s² equal 1 in both branches, and Nyquist gives g. a2 is (1 − √2·s +
        /// s²)/b, written as b − 2√2·s.
        /// </summary>
        public static void Hishelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
            double s, ss, sss, b,f;
            double k = System.Math.Tan(Math.PI / samplerate * freq);
            double g = System.Math.Exp(FA.LN10OVER20 * gain);

            if (g < 1)
            {
                s = k;
                k = k / System.Math.Sqrt(g);
            }
            else
            {
                s = k * System.Math.Sqrt(g);
            }
            
            ss = System.Math.Pow(s, 2);
            sss = System.Math.Pow(k, 2);
            b = 1 + FA.ROOT2  * s + ss;
            f = FA.ROOT2 * k;
            filter.b0 = g * (1 + f + sss) / b;
            filter.b1 = g * 2 * (sss - 1) / b;
            filter.b2 = g * (1 - f + sss) / b;
            filter.a1 = 2 * (ss - 1) / b;
            filter.a2 = (b - 2* FA.ROOT2 * s) / b;
        }

        /// <summary>
        /// First-order low shelf. The DC ratio is k/s, which is g in both branches (k/(k/g) for a
        /// boost, k·g/k for a cut), and Nyquist gives 1, so no overall g factor is needed.
        /// </summary>
        public static void Loshelv6dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
            double s, b;
            double k = System.Math.Tan(Math.PI / samplerate * freq);
            double g = System.Math.Exp(FA.LN10OVER20 * gain);
            if (g < 1)
            {
                s = k;
                k = k * g;
            }
            else
            {
                s = k / g;
            }
            b = s + 1;
            filter.b0 = (k + 1) / b;
            filter.b1 = (k - 1) / b;
            filter.a1 = (s-1) / b;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        /// <summary>
        /// Second-order low shelf. Through the sqrt(g) split the DC ratio k²/s² equals g, Nyquist
        /// stays at 1, and both polynomials use √2 damping.
        /// </summary>
        public static void Loshelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
            double s, ss, sss, b, f;
            double k = System.Math.Tan(Math.PI / samplerate * freq);
            double g = System.Math.Exp(FA.LN10OVER20 * gain);

            if (g < 1)
            {
                s = k;
                k = k * System.Math.Sqrt(g);
            }
            else
            {
                s = k / System.Math.Sqrt(g);
            }

            ss = System.Math.Pow(s, 2);
            sss = System.Math.Pow(k, 2);
            b = 1 + FA.ROOT2 * s + ss;
            f = FA.ROOT2 * k;
            filter.b0 = (1 + f + sss) / b;
            filter.b1 = 2 * (sss - 1) / b;
            filter.b2 = (1 - f + sss) / b;
            filter.a1 = 2 * (ss - 1) / b;
            filter.a2 = (1 - FA.ROOT2 * s + ss) / b;
        }

        /// <summary>
        /// First-order highpass in which c1 scales k, so the corner sits at freq when c1 is 1,
        /// which is what EQ passes. b1 = −b0 puts the zero at DC. At Nyquist, 2/b over 1 − a1 = 2/b
        /// gives unity gain.
        /// </summary>
        public static void Hipass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
            double b, k;
            k = System.Math.Tan(Math.PI / samplerate * freq);
            b = c1 * k + 1;
            filter.a1 = (b - 2) / b;
            filter.b0 = 1 / b;
            filter.b1 = -1 * filter.b0;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        /// <summary>
        /// Second-order highpass with denominator 1 + c1·k + c2·k². EQ passes c1 = 1/quality and c2
        /// = 1, so quality 0.707 gives c1 ≈ 1.414.
        /// </summary>
        public static void Hipass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2, float freq)
        {
            double kk, k, b;
            k = System.Math.Tan(Math.PI / samplerate * freq);
            kk = System.Math.Pow(k, 2);
            b = 1 + c1 * k + c2 * kk;
            filter.a1 = 2 * (c2 * kk - 1) / b;
            // a2 equals (1 − c1·k + c2·k²)/b.
            filter.a2 = (b - c1 * k * 2) / b;
            // The numerator b0·(1 − z⁻¹)² has a double zero at DC. Choosing b0 = (1 − a1 + a2)/4
            // makes it equal the denominator at z = −1, so the gain at Nyquist is exactly 1.
            filter.b0 = (1 - filter.a1 + filter.a2) / 4;
            filter.b1 = -2 * filter.b0;
            filter.b2 = filter.b0;
        }

        /// <summary>
        /// First-order lowpass in which b0 = b1 puts the zero at Nyquist. At DC, 2k/b over (b + k −
        /// c1)/b = 2k/b gives unity. EQ passes c1 = 1.
        /// </summary>
        public static void Lopass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
            double b, k;
            k = System.Math.Tan(Math.PI / samplerate * freq);
            b = k + c1;
            filter.a1 = (k - c1) / b;
            filter.b0 = k / b;
            filter.b1 = filter.b0;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        public static void Lopass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2, float freq)
        {
            double a, b, c;
            // Here b holds the prewarped tan value and a its square, and c is the unnormalized
            // leading denominator term.
            b = System.Math.Tan(Math.PI / samplerate * freq);
            a = System.Math.Pow(b, 2);
            c = c2 + c1 * b + a;
            filter.a1 = 2 * (a - c2) / c;
            filter.a2 = (c - c1 * b * 2) / c;
            // With the (1 + z⁻¹)² numerator, b0 = (1 + a1 + a2)/4 matches the denominator at z =
            // 1. That gives exactly 0 dB at DC and a double zero at Nyquist.
            filter.b0 = (1 + filter.a1 + filter.a2) / 4;
            filter.b1 = 2 * filter.b0;
            filter.b2 = filter.b0;
        }

        /// <summary>
        /// H(z) = (a1 + z⁻¹)/(1 + a1·z⁻¹), whose numerator is the denominator reversed. The
        /// magnitude is therefore 1 everywhere and only the phase moves: 0 at DC, −90 degrees at
        /// freq, and toward ±180 at Nyquist.
        /// </summary>
        public static void Allpass1st(double samplerate, ref FILTERCOEFF filter, float freq)
        {
            double k;
            k = System.Math.Tan(Math.PI / samplerate * freq);
            double sq2 = 1;
            filter.a1 = (k - sq2) / (k + sq2);
            filter.a2 = 0;
            filter.b0 = filter.a1;
            filter.b1 = 1;
            filter.b2 = 0;
        }

        /// <summary>
        /// Second-order allpass. b0, b1 and b2 are a2, a1 and 1, the denominator reversed, so the
        /// magnitude is 1 and the phase passes half a turn at freq. quality is reduced by
        /// cos(π·freq/samplerate), on the local value only as in Parametric, and then inverted into
        /// the damping s.
        /// </summary>
        public static void Allpass2nd(double samplerate, ref FILTERCOEFF filter, float freq, float quality)
        {
            double k, t, kk, s, b;

            k = Math.PI / samplerate * freq;
            t = System.Math.Tan(k);
            kk = System.Math.Pow(t, 2);
            quality = quality * (float)System.Math.Cos(k);
            s = 1 / quality;
            b = 1 / (1 + s * t + kk);

            filter.a1 = 2 * (kk - 1) * b;
            filter.a2 = (1 - s * t + kk) * b;
            filter.b0 = filter.a2;
            filter.b1 = filter.a1;
            filter.b2 = 1;
        }

        /// <summary>
        /// Maps point i of nrofpoints to 20·1000^(i/(nrofpoints − 1)), so point 0 gives 20 and the
        /// last point 20000. With 301 points, i = 150 gives about 632. nrofpoints must be at least
        /// 2, or the divisor is zero. COEFF.InitializeCoeff builds the same grid.
        /// </summary>
        public static double GetFreqForPoint(int nrofpoints, int i)
        {
            return 20 * System.Math.Exp(i * System.Math.Log(1000) / (nrofpoints - 1));
        }
        
        /// <summary>
        /// Same mapping with a fractional index, for positions between grid points.
        /// </summary>
        public static double GetFreqForPoint2(int nrofpoints, double i)
        {
            return 20 * System.Math.Exp(i * System.Math.Log(1000) / (nrofpoints - 1));
        }

        public static int GetPointForFreq(int nrofpoints, double freq)
        {
            // Inverse of GetFreqForPoint, rounded by adding 0.5 before the int cast and then
            // clamped to the grid. With 301 points, 1000 gives 169.9 + 0.5, which becomes 170. 10
            // gives about −29.6, which casts to −29 and returns 0.
            int p = (int)((System.Math.Log(freq / 20) * (nrofpoints - 1) / System.Math.Log(1000)) + 0.5);
            if (p < 0)
                return 0;
            if (p >= nrofpoints)
                return nrofpoints - 1;
            return p;
        }

        /// <summary>
        /// Unrounded inverse, clamped to 0 .. nrofpoints - 1.
        /// </summary>
        public static double GetPointForFreq2(int nrofpoints, double freq)
        {
            // With 301 points, 1000 returns about 169.9 here, unrounded.
            double p = (System.Math.Log(freq / 20) * (nrofpoints - 1) / System.Math.Log(1000));
            if (p < 0)
                return 0;
            if (p > nrofpoints - 1)
                return nrofpoints - 1;
            return p;
        }

    }

    /// <summary>
    /// Per-point cache of sin and cos of ω and 2ω, where ω = 2π·f/samplerate for grid frequency f.
    /// These are exactly the four values the response loops need for each second-order section.
    /// </summary>
    public class COEFF
    {
        public int nrofpoints;
        public List<double> sin_omega = new List<double>();
        public List<double> sin_2omega = new List<double>();
        public List<double> cos_omega = new List<double>();
        public List<double> cos_2omega = new List<double>();
        /// <summary>
        /// Read only inside InitializeCoeff. The early return there compares only the point count,
        /// so a new samplerate takes effect on the next call with a different count.
        /// </summary>
        public double samplerate = 48000;

        /// <summary>
        /// Leaves nrofpoints at 0 and the lists empty, so the response loops do nothing until
        /// InitializeCoeff runs.
        /// </summary>
        public COEFF()
        {
        }

        public COEFF(int points)
        {
            InitializeCoeff(points);
        }

        public void InitializeCoeff(int points)
        {
            double lognrmid = System.Math.Log(1000);
            double scaleX = 2 * (Math.PI / samplerate);
            double f;

            // dif is the list length before nrofpoints changes.
            int dif = sin_omega.Count;

            if (nrofpoints == points)
                return;
            else
                nrofpoints = points;

            // Shrinks or grows the four lists to the new count. All values are recomputed below,
            // so the zeros appended here are only placeholders.
            if (dif >= points)
            {
                sin_omega.RemoveRange(nrofpoints, dif - nrofpoints);
                sin_2omega.RemoveRange(nrofpoints, dif - nrofpoints);
                cos_omega.RemoveRange(nrofpoints, dif - nrofpoints);
                cos_2omega.RemoveRange(nrofpoints, dif - nrofpoints);
            }
            else
                if (dif < nrofpoints)
                {
                    for (int i = dif; i < nrofpoints; i++)
                    {
                        sin_omega.Add(0);
                        sin_2omega.Add(0);
                        cos_omega.Add(0);
                        cos_2omega.Add(0);
                    }
                }

            for (int i = 0; i < nrofpoints; i++)
            {
                // Same log grid as FA.GetFreqForPoint, then scaled to radians. At 48000, the 1000
                // Hz point becomes ω ≈ 0.1309.
                f = 20 * System.Math.Exp(i * lognrmid / (nrofpoints - 1));
                f = f * scaleX;
                sin_omega[i] = System.Math.Sin(f);
                sin_2omega[i] = System.Math.Sin(2 * f);
                cos_omega[i] = System.Math.Cos(f);
                cos_2omega[i] = System.Math.Cos(2 * f);
            }
        }
    }

    /// <summary>
    /// Per-point response of a section cascade: logM in dB, linM as a linear factor, degPh in
    /// wrapped degrees and radPh in radians.
    /// </summary>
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
        /// A neutral entry is 0 dB, factor 1 and 0 phase. On shrinking, every kept entry is reset
        /// to neutral. On growing, only the appended entries are neutral and existing ones keep
        /// their values.
        /// </summary>
        public void InitializePixels(int points)
        {
            int dif = logM.Count;

            if (dif >= points)
            {
                logM.RemoveRange(points, dif - points);
                linM.RemoveRange(points, dif - points);
                degPh.RemoveRange(points, dif - points);
                radPh.RemoveRange(points, dif - points);

                for (int i = 0; i < points; i++)
                {
                    logM[i] = 0;
                    linM[i] = 1;
                    degPh[i] = 0;
                    radPh[i] = 0;
                }
            }
            else
                if (dif < points)
                {
                    for (int i = dif; i < points; i++)
                    {
                        logM.Add(0);
                        linM.Add(1);
                        degPh.Add(0);
                        radPh.Add(0);
                    }
                }
        }

        /// <summary>
        /// Overwrites the lists with one section's response. With z = e^{jω}, Magnitude and
        /// MagPhase are the real and imaginary parts of b0·e^{2jω} + b1·e^{jω} + b2, and r and
        /// Phase those of e^{2jω} + a1·e^{jω} + a2. The shared e^{2jω} factor cancels in both the
        /// magnitude ratio and the phase difference. The lists must hold at least coeff.nrofpoints
        /// entries.
        /// </summary>
        public void CalculateFilter(ref COEFF coeff, ref FILTERCOEFF filter)
        {
            double Magnitude, MagPhase, Phase, PhPhase, r, rr, ii, i;
            
            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                Magnitude = filter.b2 + filter.b1 * coeff.cos_omega[k] + filter.b0 * coeff.cos_2omega[k];
                rr = Magnitude * Magnitude;
                MagPhase = filter.b1 * coeff.sin_omega[k] + filter.b0 * coeff.sin_2omega[k];
                ii = MagPhase * MagPhase;

                r = filter.a2 + filter.a1 * coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = r * r;
                Phase = filter.a1 * coeff.sin_omega[k] + coeff.sin_2omega[k];
                PhPhase = Phase * Phase;

                // (rr + ii)/(i + PhPhase) is |H|², so linM takes its square root and 10·log10 of
                // the square gives 20·log10|H| in dB. For Through the ratio is 1, giving factor 1
                // and 0 dB.
                linM[k] = System.Math.Sqrt((rr + ii) / (i + PhPhase));
                logM[k] = 10 * System.Math.Log10((rr + ii) / (i + PhPhase));

                if (radPh != null)
                    radPh[k] = System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r);

                if (degPh != null)
                {
                    degPh[k] = (180 / System.Math.PI) * (System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r));
                    // The raw value is within (−360, 360), so one ±360 correction is enough; 270
                    // becomes −90.
                    if (degPh[k] > 180)
                        degPh[k] -= 360;
                    else
                        if (degPh[k] < -180)
                            degPh[k] += 360;
                }
            }
        }

        /// <summary>
        /// Cascades one more section onto the current lists: linear factors multiply, and dB and
        /// phases add. It relies on CalculateFilter having filled the lists first for the same
        /// coeff.
        /// </summary>
        public void AddFilter(ref COEFF coeff, ref FILTERCOEFF filter)
        {
            double Magnitude, MagPhase, Phase, PhPhase, r, rr, ii, i;
            
            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                Magnitude = filter.b2 + filter.b1 * coeff.cos_omega[k] + filter.b0 * coeff.cos_2omega[k];
                rr = Magnitude * Magnitude;
                MagPhase = filter.b1 * coeff.sin_omega[k] + filter.b0 * coeff.sin_2omega[k];
                ii = MagPhase * MagPhase;

                r = filter.a2 + filter.a1 * coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = r * r;
                Phase = filter.a1 * coeff.sin_omega[k] + coeff.sin_2omega[k];
                PhPhase = Phase * Phase;

                linM[k] *= System.Math.Sqrt((rr + ii) / (i + PhPhase));
                logM[k] += 10 * System.Math.Log10((rr + ii) / (i + PhPhase));

                if (radPh != null)
                    radPh[k] += System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r);

                if (degPh != null)
                {
                    degPh[k] += (180 / System.Math.PI) * (System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r));
                    // Before the add degPh is within ±180 and the new term within ±360, so the sum
                    // stays within ±540 and one correction brings it back. For example, 170 + 200
                    // = 370 becomes 10.
                    if (degPh[k] > 180)
                        degPh[k] -= 360;
                    else
                        if (degPh[k] < -180)
                            degPh[k] += 360;
                }
            }
        }

        public void CalculateXOver(ref COEFF coeff, ref XOVER xover)
        {
            // Four crossover sections in series. filter1 must go first because it overwrites; the
            // other three accumulate in any order.
            CalculateFilter(ref coeff, ref xover.filter1);
            AddFilter(ref coeff, ref xover.filter2);
            AddFilter(ref coeff, ref xover.filter3);
            AddFilter(ref coeff, ref xover.filter4);
        }
    }

    /// <summary>
    /// Two separate responses, index 0 and 1, each built from two of the four crossover sections.
    /// The f argument of the methods selects the index and must be 0 or 1.
    /// </summary>
    public class XOVERPIXELS
    {
        public List<double>[] logM = { new List<double>(), new List<double>() };
        public List<double>[] degPh = { new List<double>(), new List<double>() };
        List<double>[] linM = { new List<double>(), new List<double>() };
        List<double>[] radPh = { new List<double>(), new List<double>() };

        public XOVERPIXELS(int points)
        { 
            InitializePixels(points);
        }

        /// <summary>
        /// Resizes or resets both index sets the same way, using 0 as the fill value for every
        /// list.
        /// </summary>
        public void InitializePixels(int points)
        {
            int dif;

            for (int i = 0; i < 2; i++)
            {
                dif = logM[i].Count;

                if (dif >= points)
                {
                    logM[i].RemoveRange(points, dif - points);
                    linM[i].RemoveRange(points, dif - points);
                    degPh[i].RemoveRange(points, dif - points);
                    radPh[i].RemoveRange(points, dif - points);

                    for (int j = 0; j < points; j++)
                    {
                        logM[i][j] = 0;
                        linM[i][j] = 0;
                        degPh[i][j] = 0;
                        radPh[i][j] = 0;
                    }
                }
                else
                    if (dif < points)
                    {
                        for (int j = dif; j < points; j++)
                        {
                            logM[i].Add(0);
                            linM[i].Add(0);
                            degPh[i].Add(0);
                            radPh[i].Add(0);
                        }
                    }
            }
        }

        /// <summary>
        /// Same evaluation as PIXELS.CalculateFilter, but writing into index f. logM and both phase
        /// lists are overwritten.
        /// </summary>
        public void CalculateFilter(ref COEFF coeff, int f, ref FILTERCOEFF filter)
        {
            double Magnitude, MagPhase, Phase, PhPhase, r, rr, ii, i;


            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                Magnitude = filter.b2 + filter.b1 * coeff.cos_omega[k] + filter.b0 * coeff.cos_2omega[k];
                rr = Magnitude * Magnitude;
                MagPhase = filter.b1 * coeff.sin_omega[k] + filter.b0 * coeff.sin_2omega[k];
                ii = MagPhase * MagPhase;

                r = filter.a2 + filter.a1 * coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = r * r;
                Phase = filter.a1 * coeff.sin_omega[k] + coeff.sin_2omega[k];
                PhPhase = Phase * Phase;

                linM[f][k] *= System.Math.Sqrt((rr + ii) / (i + PhPhase));
                logM[f][k] = 10 * System.Math.Log10((rr + ii) / (i + PhPhase));

                if (radPh != null)
                    radPh[f][k] = System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r);

                if (degPh != null)
                {
                    degPh[f][k] = (180 / System.Math.PI) * (System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r));
                    if (degPh[f][k] > 180)
                        degPh[f][k] -= 360;
                    else
                        if (degPh[f][k] < -180)
                            degPh[f][k] += 360;
                }
            }
        }

        public void CalculateXOver(ref COEFF coeff, ref XOVER xover)
        {
            // filter1 and filter2 form index 0, and filter3 and filter4 form index 1. Each pair
            // starts with CalculateFilter so its second section adds to a fresh result.
            CalculateFilter(ref coeff, 0, ref xover.filter1);
            AddFilter(ref coeff, 0, ref xover.filter2);
            CalculateFilter(ref coeff, 1, ref xover.filter3);
            AddFilter(ref coeff, 1, ref xover.filter4);
        }
        
        /// <summary>
        /// Adds one section's dB and phase to index f. The same single ±360 correction keeps degPh
        /// within range.
        /// </summary>
        public void AddFilter(ref COEFF coeff, int f, ref FILTERCOEFF filter)
        {
            double Magnitude, MagPhase, Phase, PhPhase, r, rr, ii, i;

            for (int k = 0; k < coeff.nrofpoints; k++)
            {
                Magnitude = filter.b2 + filter.b1 * coeff.cos_omega[k] + filter.b0 * coeff.cos_2omega[k];
                rr = Magnitude * Magnitude;
                MagPhase = filter.b1 * coeff.sin_omega[k] + filter.b0 * coeff.sin_2omega[k];
                ii = MagPhase * MagPhase;

                r = filter.a2 + filter.a1 * coeff.cos_omega[k] + coeff.cos_2omega[k];
                i = r * r;
                Phase = filter.a1 * coeff.sin_omega[k] + coeff.sin_2omega[k];
                PhPhase = Phase * Phase;

                logM[f][k] += 10 * System.Math.Log10((rr + ii) / (i + PhPhase));

                if (radPh != null)
                    radPh[f][k] += System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r);

                if (degPh != null)
                {
                    degPh[f][k] += (180 / System.Math.PI) * (System.Math.Atan2(MagPhase, Magnitude) - System.Math.Atan2(Phase, r));
                    if (degPh[f][k] > 180)
                        degPh[f][k] -= 360;
                    else
                        if (degPh[f][k] < -180)
                            degPh[f][k] += 360;
                }
            }
        }
    }
    
    
    /// <summary>
    /// Magnitude and phase lists sized through Count. Setting Count resizes them through
    /// InitializePixels, and reading it returns the length of logM.
    /// </summary>
    public class MISCPIXELS
    {
        public List<double> logM = new List<double>();
        public List<double> degPh = new List<double>();
        List<double> linM = new List<double>();
        List<double> radPh = new List<double>();

        public MISCPIXELS(int points)
        { 
            InitializePixels(points);
        }

        public int Count 
        {
            get { return logM.Count; }
            set { InitializePixels(value); }
        }

        /// <summary>
        /// Shrinking resets kept entries to 0 dB, factor 1 and 0 phase. Growing appends 0 to every
        /// list, linM included.
        /// </summary>
        public void InitializePixels(int points)
        {
            int dif = logM.Count;

            if (dif >= points)
            {
                logM.RemoveRange(points, dif - points);
                linM.RemoveRange(points, dif - points);
                degPh.RemoveRange(points, dif - points);
                radPh.RemoveRange(points, dif - points);

                for (int i = 0; i < points; i++)
                {
                    logM[i] = 0;
                    linM[i] = 1;
                    degPh[i] = 0;
                    radPh[i] = 0;
                }
            }
            else
                if (dif < points)
                {
                    for (int i = dif; i < points; i++)
                    {
                        logM.Add(0);
                        linM.Add(0);
                        degPh.Add(0);
                        radPh.Add(0);
                    }
                }
        }
    }

    /// <summary>
    /// One equalizer band: eq holds its settings and filter the coefficients derived from them.
    /// Every Parameter overload refreshes filter.
    /// </summary>
    public class EQ
    {
        public EQPARAMETER eq;
        public FILTERCOEFF filter;

        public EQ()
        {
        }

        /// <summary>
        /// Recomputes filter from the current eq, leaving eq as it is.
        /// </summary>
        public void Parameter(double samplerate)
        {
            CalculateEQFilterCoeff(samplerate, ref eq, ref filter);
        }

        public void Parameter(double samplerate, ref EQPARAMETER e)
        {
            eq = e;
            CalculateEQFilterCoeff(samplerate, ref eq, ref filter);
        }

        /// <summary>
        /// Stores all six settings, then recomputes. gain is in dB and freq in the samplerate unit,
        /// as FA expects.
        /// </summary>
        public void Parameter(double samplerate, bool bypass, FILTERTYPES type, float freq, float gain, float quality, SLOPE_TYPES slope)
        {
            eq.bypass = bypass;
            eq.type = type;
            eq.freq = freq;
            eq.gain = gain;
            eq.quality = quality;
            eq.slope = slope;
            CalculateEQFilterCoeff(samplerate, ref eq, ref filter);
        }

        /// <summary>
        /// Bypass wins over type and slope. For the types with a slope, a slope value matching
        /// neither case leaves filter as it was, and so does a type missing from the switch. The 6
        /// dB highpass and lowpass ignore quality, while the 12 dB ones pass c1 = 1/quality and c2
        /// = 1.
        /// </summary>
        private void CalculateEQFilterCoeff(double samplerate, ref EQPARAMETER eq, ref FILTERCOEFF filter)
        {
            if (eq.bypass)
            {
                FA.Through(ref filter);
                return;
            }
            switch (eq.type)
            {
                case FILTERTYPES.HISHELV:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Hishelv6dB(samplerate, ref filter, eq.freq, eq.gain);
                            break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Hishelv12dB(samplerate, ref filter, eq.freq, eq.gain);
                            break;
                    }
                    break;
                case FILTERTYPES.LOSHELV:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Loshelv6dB(samplerate, ref filter, eq.freq, eq.gain);
                            break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Loshelv12dB(samplerate, ref filter, eq.freq, eq.gain);
                            break;
                    }
                    break;
                case FILTERTYPES.PEQ:
                case FILTERTYPES.PROPORTIONAL_Q:
                case FILTERTYPES.CONSTANT_Q:
                case FILTERTYPES.BANDPASS:
                case FILTERTYPES.NOTCH:
                    // All five band types go through FA.Parametric, which branches on eq.type
                    // again.
                    FA.Parametric(samplerate, ref filter, eq.freq, eq.gain, eq.quality, eq.type);
                    break;
                case FILTERTYPES.HIPASS:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Hipass6dB(samplerate, ref filter, 1, eq.freq);
                            break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Hipass12dB(samplerate, ref filter, 1d / eq.quality, 1, eq.freq);
                            break;
                    }
                    break;
                case FILTERTYPES.LOPASS:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Lopass6dB(samplerate, ref filter, 1, eq.freq);
                            break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Lopass12dB(samplerate, ref filter, 1d / eq.quality, 1, eq.freq);
                            break;
                    }
                    break;
                case FILTERTYPES.ALLPASS:
                    switch (eq.slope)
                    {
                        // SIX_DB_SLOPE selects the first-order allpass, which takes no quality;
                        // TWELVE_DB_SLOPE selects the second-order one.
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Allpass1st(samplerate, ref filter, eq.freq);
                            break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Allpass2nd(samplerate, ref filter, eq.freq, eq.quality);
                            break;
                    }
                    break;
            }
        }

    }
}
