/*
 * Fills a FILTERCOEFF with biquad coefficients for many filter shapes, most of them prewarped
 * through tan(π·f/fs), and maps between frequencies and indices of the log grid that COEFF builds.
 * Each builder writes b0, b1, b2, a1 and a2 for (b0 + b1z⁻¹ + b2z⁻²)/(1 + a1z⁻¹ + a2z⁻²), already
 * divided by the leading denominator term, which is the form the PIXELS classes evaluate.
 * Parametric dispatches on a FILTERTYPES value; the other builders are called directly, and the
 * first-order ones set a2 and b2 to zero.
 */
using System;

namespace DSP
{
    public class FA
    {
        public FA()
        {
        }
        /// <summary>
        /// LN10OVER20 is ln(10)/20, so exp(LN10OVER20·gain) = 10^(gain/20); 6 dB gives ≈ 1.995.
        /// LN10OVER40 gives the square root of that amplitude.
        /// </summary>
        public const double LN10OVER20 = 0.115129254;
        public const double LN10OVER40 = 0.057564627324851;
        public const double TWOTIMESPI = 6.2831853071795862;
        /// <summary>
        /// These two are used only by the PROPORTIONAL_Q case. They are reciprocals, 10^(−0.6) and
        /// 10^(0.6).
        /// </summary>
        public const double MAX_GAIN1 = 0.2511886431509580;
        public const double MAX_GAIN2 = 3.9810717055349700;
        public const double ROOT2 = 1.414213562;

        /// <summary>
        /// An identity section: 0 dB and zero phase at every point.
        /// </summary>
        public static void Through(ref DSP.FILTERCOEFF filter)
        {
            filter.a1 = 0;
            filter.a2 = 0;
            filter.b0 = 1;
            filter.b1 = 0;
            filter.b2 = 0;
        }

        /// <summary>
        /// Every case writes all five coefficients. LOSHELVQ and HISHELVQ delegate to loshelve and
        /// hishelve, which also clamp gain and quality.
        /// </summary>
        public static void Parametric(double samplerate, ref DSP.FILTERCOEFF filter, double freq, double gain,
            double quality, DSP.FILTERTYPES type)
        {
            double ang;
            double AL;
            double AH;
            double alpha;
            double beta;
            double a;
            double A;
            double fcos;

            double ang_max;
            double AL_max;
            double AH_max;
            double alpha_max;
            double beta_max;

            double ang_q;
            double s;

            double d;

            switch (type)
            {
                case FILTERTYPES.PEQ:
                case FILTERTYPES.LOSHELV:
                case FILTERTYPES.HISHELV:
                case FILTERTYPES.HIPASS:
                case FILTERTYPES.LOPASS:
                case FILTERTYPES.ALLPASS:
                case FILTERTYPES.ASYMMETRIC:
                // HIPASS, LOPASS, ALLPASS, the other listed types and any unlisted value all get
                // these same peaking coefficients.
                default:
                    ang = 3.141592653589793/samplerate*freq;
                    AH = Math.Exp(LN10OVER20*gain);
                    fcos = quality*Math.Cos(ang);

                    // Both branches make AL/β equal AH. At 0 dB, AH = 1 takes the boost branch
                    // with AL = β, so b0 = 1, b1 = a1 and b2 = a2, and the section leaves signals
                    // unchanged.
                    if ((AH < 1.0)) // Cut
                    {
                        AL = 1.0/fcos;
                        beta = 1.0/(fcos*AH);
                    }
                    else // Boost
                    {
                        AL = AH/fcos;
                        beta = 1.0/fcos;
                    }
                    alpha = Math.Tan(ang);
                    a = 1.0 + beta*alpha + alpha*alpha;
                    filter.b0 = (1.0 + AL*alpha + alpha*alpha)/a;
                    filter.b1 = 2.0*(-1.0 + alpha*alpha)/a;
                    filter.b2 = (1.0 - AL*alpha + alpha*alpha)/a;
                    // a1 equals b1 because numerator and denominator share the middle term 2(α² −
                    // 1)/a.
                    filter.a1 = filter.b1;
                    filter.a2 = (1.0 - beta*alpha + alpha*alpha)/a;
                    break;
                case FILTERTYPES.NOTCH:
                    // notch scaled
                    ang = 3.141592653589793/samplerate*freq;
                    // ang is half the normalized angle, but the cosine uses the full 2π·f/fs.
                    // Since b1/b0 = −2cos(2πf/fs) and b2 = b0, the zeros lie on the unit circle at
                    // freq, which gives zero gain there.
                    s = quality + Math.Sin(ang);
                    filter.a1 = -2*quality*Math.Cos(TWOTIMESPI/samplerate*freq)/s;
                    filter.a2 = (quality - Math.Sin(ang))/s;

                    filter.b0 = quality/s;
                    filter.b1 = filter.a1;
                    filter.b2 = filter.b0;
                    break;
                case FILTERTYPES.LOSHELVQ:
                    loshelve(samplerate, ref filter, freq, gain, quality);
                    break;
                case FILTERTYPES.HISHELVQ:
                    hishelve(samplerate, ref filter, freq, gain, quality);
                    break;
                case FILTERTYPES.PROPORTIONAL_Q:
                    ang_max = 3.141592653589793/samplerate*freq;
                    AH_max = Math.Exp(LN10OVER20*gain);
                    fcos = quality*Math.Cos(ang_max);

                    // AL_max/β_max still equals AH_max, and 0 dB still yields a flat section. The
                    // fixed factors now scale both terms, though, and the gain enters β_max for
                    // boosts (MAX_GAIN2/(fcos·AH_max)) and AL_max for cuts.
                    if ((AH_max < 1.0)) // Cut
                    {
                        AL_max = AH_max/fcos/MAX_GAIN1;
                        beta_max = 1.0/(fcos*MAX_GAIN1);
                    }
                    else // Boost
                    {
                        AL_max = MAX_GAIN2/fcos;
                        beta_max = MAX_GAIN2/fcos/AH_max;
                    }
                    alpha_max = Math.Tan(ang_max);
                    d = 1.0 + beta_max*alpha_max + alpha_max*alpha_max;
                    filter.b0 = (1.0 + AL_max*alpha_max + alpha_max*alpha_max)/d;
                    filter.b1 = 2.0*(-1.0 + alpha_max*alpha_max)/d;
                    filter.b2 = (1.0 - AL_max*alpha_max + alpha_max*alpha_max)/d;
                    filter.a1 = filter.b1;
                    filter.a2 = (1.0 - beta_max*alpha_max + alpha_max*alpha_max)/d;
                    break;
                case FILTERTYPES.CONSTANT_Q:
                    // Uses the full angle 2π·f/fs and A = 10^(gain/40). This has the cookbook
                    // peaking form with β as the bandwidth term, so the amplitude at freq is A² =
                    // 10^(gain/20). Because alpha is divided by A, β grows in proportion to A.
                    // Gain 0 gives A = 1 and a flat section.
                    ang = TWOTIMESPI*freq/samplerate;
                    A = Math.Exp(gain*LN10OVER40);

                    alpha = quality*Math.Cos(freq*3.141592653589793/samplerate)/A;
                    beta = Math.Sin(ang)/2.0/alpha;

                    d = 1.0+beta/A;
                    filter.b0 = (1.0 + beta*A)/d;
                    filter.b1 = -2.0 * (Math.Cos(ang))/d;
                    filter.b2 = (1.0 - beta*A)/d;
                    filter.a1 = filter.b1;
                    filter.a2 = (1.0 - beta/A)/d;
                    break;
                case FILTERTYPES.BANDPASS:
                    // Same denominator as the notch. The numerator sin(ang)/s·(1 − z⁻²) puts zeros
                    // at DC and at half the sample rate.
                    ang_q = 3.141592653589793/samplerate*freq;
                    s = quality + Math.Sin(ang_q);
                    filter.a1 = -2*quality*Math.Cos(TWOTIMESPI/samplerate*freq)/s;
                    filter.a2 = (quality - Math.Sin(ang_q))/s;

                    filter.b0 = Math.Sin(ang_q)/s;
                    filter.b1 = 0;
                    filter.b2 = -filter.b0;
                    break;
            }
        }

        /// <summary>
        /// Clamps in place. NaN fails both comparisons and is left unchanged.
        /// </summary>
        public static void rangeValue(ref double value, double min, double max)
        {
            if (value < min)
            {
                value = min;
            }
            else if (value > max)
            {
                value = max;
            }
        }

        public static void rangeFValue(ref float value, float min, float max)
        {
            if (value < min)
            {
                value = min;
            }
            else if (value > max)
            {
                value = max;
            }
        }

        public static void loshelve(double samplerate, ref DSP.FILTERCOEFF filter, double freq, double gain,
            double quality)
        {
            // The clamps change only this method's copies of quality and gain; for example, gain
            // 15 becomes 12 and quality 0.1 becomes 0.4.
            rangeValue(ref quality, 0.4, 2);
            rangeValue(ref gain, -18, 12);

            double ang;
            double w;
            double w2;
            double E;
            double e;
            double ee;
            double aa;
            double d;
            double s;
            double m;

            if (quality != 0)
            {
                ang = 3.141592653589793/samplerate*freq;
                w = Math.Tan(ang);
                // For a cut, E is built from −gain and the exponent signs flip. So e, ee, aa and d
                // end up as the same powers of 10^(gain/20) as in the boost branch.
                if (gain < 0)
                {
                    E = Math.Exp(LN10OVER20*-gain);
                    e = Math.Pow(E, -0.25);
                    ee = Math.Pow(E, -0.5);
                    aa = Math.Pow(E, 0.25);
                    d = Math.Pow(E, 0.5);
                }
                else
                {
                    E = Math.Exp(LN10OVER20*gain);
                    e = Math.Pow(E, 0.25);
                    ee = Math.Pow(E, 0.5);
                    aa = Math.Pow(E, -0.25);
                    d = Math.Pow(E, -0.5);
                }
                // After the branch, d and ee are scaled by w² and aa and e by w/quality. DC gain
                // (b0 + b1 + b2)/(1 + a1 + a2) reduces to ee/d = 10^(gain/20). At half the sample
                // rate both sums reduce to 4/m, giving unity.
                w2 = w*w;
                d *= w2;
                ee *= w2;
                s = w/quality;
                aa *= s;
                e *= s;
                m = 1 + aa + d;
                filter.a1 = 2*(d - 1)/m;
                filter.a2 = (1 - aa + d)/m;
                filter.b1 = 2*(ee - 1)/m;
                filter.b0 = (1 + e + ee)/m;
                filter.b2 = (1 - e + ee)/m;
            }
            else
            {
                filter.a1 = 0;
                filter.a2 = 0;
                filter.b1 = 0;
                filter.b0 = 1;
                filter.b2 = 0;
            }
        }

        public static void hishelve(double samplerate, ref DSP.FILTERCOEFF filter, double freq, double gain,
            double quality)
        {
            rangeValue(ref quality, 0.4, 2);
            rangeValue(ref gain, -18, 12);

            double ang;
            double w;
            double w2;
            double E;
            double e;
            double ee;
            double d;
            double s;
            double m;
            double n;

            if (quality != 0)
            {
                ang = 3.141592653589793/samplerate*freq;
                w = Math.Tan(ang);
                if (gain < 0)
                {
                    E = Math.Exp(LN10OVER20*-gain);
                    e = Math.Pow(E, -0.25);
                    ee = Math.Pow(E, -0.5);
                    d = Math.Pow(E, 0.25);
                    n = Math.Pow(E, 0.5);
                }
                else
                {
                    E = Math.Exp(LN10OVER20*gain);
                    e = Math.Pow(E, 0.25);
                    ee = Math.Pow(E, 0.5);
                    d = Math.Pow(E, -0.25);
                    n = Math.Pow(E, -0.5);
                }
                w2 = w*w;

                // Here w² is the unscaled term and ee, n carry the gain. At DC both sums reduce to
                // 4w²/m, giving unity; at half the sample rate the gain is ee/n = 10^(gain/20).
                s = w/quality;
                d *= s;
                e *= s;
                m = w2 + d + n;
                filter.a1 = 2*(w2 - n)/m;
                filter.a2 = (w2 - d + n)/m;
                filter.b1 = 2*(w2 - ee)/m;
                filter.b0 = (w2 + e + ee)/m;
                filter.b2 = (w2 - e + ee)/m;
            }
            else
            {
                filter.a1 = 0;
                filter.a2 = 0;
                filter.b1 = 0;
                filter.b0 = 1;
                filter.b2 = 0;
            }
        }

        public static void Hishelv6dB(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float gain)
        {
            double b;
            double a;
            // First-order shelf. DC gain (b0 + b1)/(1 + a1) = d·c/a is 1 in both branches, because
            // a cut divides c by d first. At half the sample rate (b0 − b1)/(1 − a1) = d.
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = Math.Exp(LN10OVER20*gain);
            if (d < 1)
            {
                a = c;
                c = c/d;
            }
            else
            {
                a = c*d;
            }
            b = a + 1;
            filter.b0 = (d)*(c + 1)/b;
            filter.b1 = (d)*(c - 1)/b;
            filter.a1 = (a - 1)/b;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        public static void Hishelv12dB(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float gain)
        {
            double A;
            double AA;
            double WW;
            double n;
            double o;
            // DC gain d·w²/A² is 1 in both branches, and the gain at half the sample rate is d.
            // Since 2.828427124 is 2·√2, a2 = (1 − √2·A + A²)/n, the same form as in Loshelv12dB.
            double w = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = Math.Exp(LN10OVER20*gain);
            if (d < 1)
            {
                A = w;
                w = w/Math.Sqrt(d);
            }
            else
            {
                A = w*Math.Sqrt(d);
            }
            AA = A*A;
            WW = w*w;
            n = 1 + ROOT2*A + AA;
            o = ROOT2*w;

            filter.b0 = d*(1 + o + WW)/n;
            filter.b1 = d*2*(-1 + WW)/n;
            filter.b2 = d*(1 - o + WW)/n;
            filter.a1 = 2*(-1 + AA)/n;
            filter.a2 = (n - 2.828427124*A)/n;
        }

        public static void Loshelv6dB(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float gain)
        {
            double b;
            double a;
            // Mirror of Hishelv6dB. DC gain c/a equals d in both branches, and the gain at half
            // the sample rate is 1.
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = Math.Exp(LN10OVER20*gain);
            if (d < 1)
            {
                a = c;
                c = c*d;
            }
            else
            {
                a = c/d;
            }
            b = a + 1;
            filter.b0 = (c + 1)/b;
            filter.b1 = (c - 1)/b;
            filter.a1 = (a - 1)/b;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        public static void Loshelv12dB(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float gain)
        {
            double A;
            double AA;
            double WW;
            double n;
            double o;
            // DC gain w²/A² equals d in both branches, and the gain at half the sample rate is 1.
            double w = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = Math.Exp(LN10OVER20*gain);
            if (d < 1)
            {
                A = w;
                w = w*Math.Sqrt(d);
            }
            else
            {
                A = w/Math.Sqrt(d);
            }
            AA = A*A;
            WW = w*w;
            n = 1 + ROOT2*A + AA;
            o = ROOT2*w;

            filter.b0 = (1 + o + WW)/n;
            filter.b1 = 2*(-1 + WW)/n;
            filter.b2 = (1 - o + WW)/n;
            filter.a1 = 2*(-1 + AA)/n;
            filter.a2 = (1 - ROOT2*A + AA)/n;
        }

        public static void Hipass6dB(double samplerate, ref DSP.FILTERCOEFF filter, double c1, float freq)
        {
            // c1 scales the prewarped frequency. b1 = −b0 puts a zero at DC, and (b0 − b1)/(1 −
            // a1) = 1 gives unity at half the sample rate. With c1 = 1, a1 = (c − 1)/(c + 1).
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            double a = c1*c + 1;
            filter.a1 = (a - 2)/a;
            filter.b0 = 1/a;
            filter.b1 = -1*filter.b0;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        public static void Hipass12dB(double samplerate, ref DSP.FILTERCOEFF filter, double c1, double c2, float freq)
        {
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = c*c;
            double a = 1 + c1*c + c2*d;
            filter.a1 = 2*(c2*d - 1)/a;
            filter.a2 = (a - c1*c*2)/a;
            // b0 makes the gain at half the sample rate, (b0 − b1 + b2)/(1 − a1 + a2), exactly 1.
            // b1 = −2b0 and b2 = b0 give a double zero at DC.
            filter.b0 = (1 - filter.a1 + filter.a2)/4;
            filter.b1 = -2*filter.b0;
            filter.b2 = filter.b0;
        }

        public static void Lopass6dB(double samplerate, ref DSP.FILTERCOEFF filter, double c1, float freq)
        {
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            // DC gain 2c/(a + c − c1) = 1, and b1 = b0 puts the zero at half the sample rate.
            double a = c + c1;
            filter.a1 = (c - c1)/a;
            filter.b0 = c/a;
            filter.b1 = filter.b0;
            filter.a2 = 0;
            filter.b2 = 0;
        }

        public static void Lopass12dB(double samplerate, ref DSP.FILTERCOEFF filter, double c1, double c2, float freq)
        {
            double c = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = c*c;
            double a = c2 + c1*c + d;
            filter.a1 = 2*(d - c2)/a;
            filter.a2 = (a - c1*c*2)/a;
            // b0 makes the DC gain (b0 + b1 + b2)/(1 + a1 + a2) exactly 1, and b1 = 2b0, b2 = b0
            // give a double zero at half the sample rate. Unlike Hipass12dB, c2 here is the
            // constant term of a.
            filter.b0 = (1 + filter.a1 + filter.a2)/4;
            filter.b1 = 2*filter.b0;
            filter.b2 = filter.b0;
        }

        public static void Allpass1st(double samplerate, ref DSP.FILTERCOEFF filter, float freq)
        {
            double t = Math.Tan(3.1415926535897931/samplerate*freq);
            double d = 1;
            // The numerator (a1, 1) is the denominator (1, a1) reversed, so the magnitude is 1 at
            // every frequency and only the phase changes.
            filter.a1 = (t - d)/(t + d);
            filter.a2 = 0;
            filter.b0 = filter.a1;
            filter.b1 = 1d;
            filter.b2 = 0;
        }

        public static void Allpass2nd(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float quality)
        {
            double w = 3.1415926535897931/samplerate*freq;
            double c = Math.Tan(w);
            double o = c*c;
            // quality, a local float copy, is scaled by cos(w) before its reciprocal d is taken.
            // b0 = a2, b1 = a1 and b2 = 1 mirror the denominator, which gives unit magnitude
            // everywhere.
            quality = quality*(float)(Math.Cos(w));
            double d = 1/quality;
            double aa = 1/(1 + d*c + o);
            filter.a1 = 2*(o - 1)*aa;
            filter.a2 = (1 - d*c + o)*aa;
            filter.b0 = filter.a2;
            filter.b1 = filter.a1;
            filter.b2 = 1;
        }

        public static void Notch(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float quality)
        {
            // Same formulas as the NOTCH case of Parametric, with float inputs.
            double ang = 3.1415926535897931/samplerate*freq;
            double d = quality + Math.Sin(ang);
            filter.a1 = -2*quality*Math.Cos(TWOTIMESPI/samplerate*freq)/d;
            filter.a2 = (quality - Math.Sin(ang))/d;
            filter.b0 = quality/d;
            filter.b1 = filter.a1;
            filter.b2 = filter.b0;
        }

        public static void Bandpass(double samplerate, ref DSP.FILTERCOEFF filter, float freq, float quality)
        {
            // Same formulas as the BANDPASS case of Parametric, with float inputs.
            double ang = 3.1415926535897931/samplerate*freq;
            double d = quality + Math.Sin(ang);
            filter.a1 = -2*quality*Math.Cos(TWOTIMESPI/samplerate*freq)/d;
            filter.a2 = (quality - Math.Sin(ang))/d;
            filter.b0 = Math.Sin(ang)/d;
            filter.b1 = 0;
            filter.b2 = -filter.b0;
        }

        public static double GetFreqForPoint(int nrofpoints, int i)
        {
            // Same mapping as COEFF.InitializeCoeff: point 0 is 20 Hz and point nrofpoints − 1 is
            // 20 kHz. GetFreqForPoint2 takes a fractional point.
            return 20*Math.Exp(i*Math.Log(1000.0)/(nrofpoints - 1));
        }

        public static double GetFreqForPoint2(int nrofpoints, double i)
        {
            return 20*Math.Exp(i*Math.Log(1000.0)/(nrofpoints - 1));
        }

        public static int GetPointForFreq(int nrofpoints, double freq)
        {
            int f;
            // Inverts GetFreqForPoint, rounds by adding 0.5 before the int cast, then clamps. With
            // 301 points, 632.5 Hz gives 150.0 + 0.5 → 150, and 30 kHz gives ≈ 318, clamped to
            // 300.
            f = (int) (Math.Log(freq/20)*(nrofpoints - 1)/Math.Log(1000.0) + 0.5);
            if (f < 0)
            {
                return 0;
            }
            else if (f >= nrofpoints)
            {
                return nrofpoints - 1;
            }
            else
            {
                return f;
            }
        }

        public static double GetPointForFreq2(int nrofpoints, double freq)
        {
            // Fractional version without rounding; the upper test is f > nrofpoints - 1, so values
            // above the last point are clamped to nrofpoints-1.
            double f = Math.Log(freq/20)*(nrofpoints - 1)/Math.Log(1000.0);

            if (f < 0)
            {
                return 0;
            }
            else if (f > nrofpoints - 1)
            {
                return nrofpoints - 1;
            }
            else
            {
                return f;
            }
        }
    }
}
