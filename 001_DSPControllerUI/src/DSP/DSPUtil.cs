/*
 * Computes normalized filter coefficients for equalizer, shelving, high-pass, low-pass and allpass
 * sections, and maps between plot point indices and a logarithmic frequency axis that runs from 20
 * Hz to 20 kHz. Each FA filter method writes b0, b1, b2, a1 and a2 into a FILTERCOEFF passed by
 * ref. Every coefficient is already divided by the leading denominator term, so that term is never
 * stored. COEFF caches the sine and cosine of ω and 2ω for each point of the same logarithmic grid
 * that GetFreqForPoint uses, at its own samplerate. MGRAPHICSEQ is a packed record of 31 floats, a
 * quality value and bypass, filter and trailing bytes.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Controls;
using CustomUIControls;
using System.Runtime.InteropServices;

namespace DSP
{
    /// <summary>
    /// Pack = 1, sequential layout and the fixed SizeConst arrays give a 136-byte image with no
    /// padding between fields: 31 floats (124 bytes), quality (4), bypass (4), filter (1) and dummy
    /// (3).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MGRAPHICSEQ
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 31, ArraySubType = UnmanagedType.R4)]
        public float[] v;
        public float quality;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] bypass;
        public byte filter;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] dummy;

        /// <summary>
        /// default(MGRAPHICSEQ) leaves all three arrays null. This constructor allocates each one
        /// at its SizeConst length so the value matches its fixed marshalled layout. The int
        /// argument has no effect on the result.
        /// </summary>
        public MGRAPHICSEQ(int a)
        {
            v = new float[31];
            filter = 0;
            bypass = new byte[4];
            quality = 0.0f;
            dummy = new byte[3];
        }
    }

    public class FA
    {
		/// <summary>
		/// Multiplying a dB value by LN10OVER20 and passing it to Math.Exp gives the linear
		/// amplitude ratio 10^(dB/20); for example, 6 dB gives exp(0.6908) ≈ 1.995. LN10OVER40
		/// gives 10^(dB/40), the square root of that ratio.
		/// </summary>
		public const double LN10OVER20 = 0.115129254;// 10^(1/20) = e^ln(10^(1/20)) = e^(ln(10)*1/20) = e^(ln(10)/20)
		public const double LN10OVER40 = 0.057564627324851;// 10^(1/40) = e^ln(10^(1/40)) = e^(ln(10)*1/40) = e^(ln(10)/40)
		public const double TWOTIMESPI = 6.2831853071795862;// 2 * 3.14159265358979323846;
		/// <summary>
		/// MAX_GAIN1 and MAX_GAIN2 are read only by the PROPORTIONAL_Q branch of Parametric.
		/// </summary>
		public const double MAX_GAIN1 = 0.251188643150958;
		public const double MAX_GAIN2 = 3.98107170553497;// = 10.0 ^ (12 / 20.0);/* maximum gain of 2nd order filter = +12dB*/
		public const double ROOT2 = 1.414213562;

        /// <summary>
        /// Setting b0 to 1 and every other coefficient to 0 makes the section's output equal its
        /// input.
        /// </summary>
        static public void Through(ref FILTERCOEFF filter) {
			filter.a1 = 0.0;
			filter.a2 = 0.0;
			filter.b0 = 1.0;
			filter.b1 = 0.0;
			filter.b2 = 0.0;
        }
        /// <summary>
        /// type selects the design; any value not matched by a case falls to the default peaking
        /// equalizer. freq is in Hz and gain in dB. quality multiplies the bandwidth term, so
        /// raising it narrows the peaking and proportional-Q shapes.
        /// </summary>
        static public void Parametric(double samplerate, ref FILTERCOEFF filter, double freq, double gain, double quality, FILTERTYPES type) {
			double wc;

			switch (type) {
			default:/* Parametric Equalizer */
				// K = tan(π·freq/samplerate) pre-warps the centre frequency for the bilinear
				// transform; for example, 1 kHz at 48 kHz gives K ≈ 0.0655. kq scales quality by
				// the cosine of the same angle.
				double K = Math.Tan(Math.PI / samplerate * freq);
				double V = Math.Exp(LN10OVER20 * gain);
				double kq = quality * Math.Cos(Math.PI / samplerate * freq);
				double c1, d1;

				// For a cut (V < 1) the gain moves from the numerator term c1 to the denominator
				// term d1, so −g dB is the exact inverse of +g dB. At 0 dB, V = 1, so c1 = d1, b0
				// = 1 and b2 = a2, which gives a flat response.
				if (V < 1.0) {
					c1 = 1.0 / kq;
					d1 = 1.0 / (kq * V);
				} else {
					c1 = V / kq;
					d1 = 1.0 / kq;
				}

                double K2 = K * K;
                // Dividing by a0 normalizes the section. b1 equals a1 because the z⁻¹ terms of
                // numerator and denominator are both 2(K²−1).
                double a0 = 1.0 + d1 * K + K2;
				filter.b0 = (1.0 + c1 * K + K2)/a0;
				filter.b1 = 2.0 * (-1.0 + K2) / a0;
				filter.b2 = (1.0 - c1 * K + K2) / a0;
				filter.a1 = filter.b1;
				filter.a2 = (1.0 - d1 * K + K2) / a0;
				break;
			// Both branches scale by the MAX_GAIN constants. At 0 dB, Vb = 1 takes the else
			// branch, where c2 = d2 = MAX_GAIN2/kqq, so numerator and denominator match and the
			// section is flat.
			case FILTERTYPES.PROPORTIONAL_Q:/* Variable bandwidth parametric equaliser*/
				double K1 = Math.Tan(Math.PI / samplerate * freq);
				double Vb = Math.Exp(LN10OVER20 * gain);
				double kqq = quality * Math.Cos(Math.PI / samplerate * freq);
				double c2, d2;
				if (Vb < 1.0) {
					c2 = Vb / kqq / MAX_GAIN1;
					d2 = 1.0 / (kqq * MAX_GAIN1);
				} else {
					c2 = MAX_GAIN2 / kqq;
					d2 = MAX_GAIN2 / kqq / Vb;
				}

				double K12 = K1 * K1;
                double a02 = 1.0 + d2 * K1 + K12;
				filter.b0 = (1.0 + c2 * K1 + K12)/a02;
				filter.b1 = 2.0 * (-1.0 + K12) / a02;
				filter.b2 = (1.0 - c2 * K1 + K12) / a02;
				filter.a1 = filter.b1;
				filter.a2 = (1.0 - d2 * K1 + K12) / a02;
				break;
			// This branch uses the unwarped angle wc = 2πf/fs with sin and cos. V2 = 10^(gain/40)
			// is split between the numerator (a·V2) and the denominator (a/V2), and it also
			// divides quality. At 0 dB, V2 = 1 and the two polynomials are equal.
			case FILTERTYPES.CONSTANT_Q:/* Constant Q resonant filters*/
				wc = TWOTIMESPI * freq / samplerate;
				double V2 = Math.Exp(gain * LN10OVER40);
				double kq2 = quality * Math.Cos(freq * Math.PI / samplerate) / V2;
				double a = Math.Sin(wc) / 2.0 / kq2;

				double b02 = 1.0 + a / V2;
				filter.b0 = (1.0 + a * V2)/b02;
				filter.b1 = -2.0 * Math.Cos(wc) / b02;
				filter.b2 = (1.0 - a * V2) / b02;
				filter.a1 = filter.b1;
				filter.a2 = (1.0 - a / V2) / b02;
				break;
			// b1 = 0 and b2 = −b0 put zeros at DC and at half the sample rate. kgain scales only
			// the numerator. t2 = t + quality is the normalizing denominator term.
			case FILTERTYPES.BANDPASS:/* Band pass filter*/
				double kgain = Math.Exp(LN10OVER20 * gain);
				double t = Math.Sin(Math.PI * freq / samplerate);
				double t2 = t + quality;
				filter.b0 = t / t2 * kgain;
				filter.b1 = 0.0;
				filter.b2 = -filter.b0;
				filter.a1 = -2.0 * quality * Math.Cos(TWOTIMESPI * freq / samplerate) / t2;
				filter.a2 = (quality - t) / t2;
				break;
			// Before normalization the numerator is quality, beta, quality and the denominator is
			// quality+sinomega, beta, quality−sinomega. kgain1 multiplies the whole numerator, so
			// at 0 dB the two polynomials differ only in their outer terms.
			case FILTERTYPES.NOTCH:/* Notch filter*/
				double kgain1 = Math.Exp(LN10OVER20 * gain);
				double sinomega = Math.Sin(Math.PI * freq / samplerate);
				double cosomega = Math.Cos(TWOTIMESPI * freq / samplerate);
				double hq = quality + sinomega;
				double beta = -2.0 * quality * cosomega;
				filter.b0 = quality * kgain1 / hq;
				filter.b2 = filter.b0;
				filter.b1 = beta * kgain1 / hq;
				filter.a1 = beta / hq;
				filter.a2 = (quality - sinomega) / hq;
				break;
			}
        }
        /// <summary>
        /// This first-order high shelf has gain 1 at DC and V at half the sample rate. For a boost,
        /// c1 = kV; at Nyquist the numerator 2V/kk over the denominator 2/kk gives V, and at DC
        /// V·k/c1 gives 1. For a cut, k is divided by V instead while c1 keeps the unscaled k.
        /// Setting a2 and b2 to zero leaves one pole and one zero.
        /// </summary>
        static public void Hishelv6dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
			double c1;
			double k = Math.Tan(Math.PI / samplerate * freq);
			double V = Math.Exp(LN10OVER20 * gain);
			if (V < 1) {
				c1 = k;
				k /= V;
			} else {
				c1 = k * V;
			}
			double kk = c1 + 1.0;
			filter.b0 = V * (k + 1.0) / kk;
			filter.b1 = V * (k - 1.0) / kk;
			filter.a1 = (c1 - 1.0) / kk;
			filter.a2 = 0;
			filter.b2 = 0;
        }
        /// <summary>
        /// This is the second-order counterpart of Hishelv6dB. sqrt(V) divides the corner between
        /// the numerator k and the denominator c2, and the numerator is multiplied by V. The result
        /// is 4V/kk over 4/kk, which is V, at half the sample rate.
        /// </summary>
        static public void Hishelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
			double c2, V1, K2;
			double k = Math.Tan(Math.PI / samplerate * freq);
			double V = Math.Exp(LN10OVER20 * gain);
			if (V < 1.0) {
				c2 = k;
				k /= Math.Sqrt(V);
			} else {
				c2 = k * Math.Sqrt(V);
			}
			V1 = c2 * c2;
			K2 = k * k;
			double kk = 1.0 + ROOT2 * c2 + V1;
			double ft = ROOT2 * k;
			filter.b0 = (1.0 + ft + K2) * V / kk;
			filter.b1 = 2.0 * (-1.0 + K2) * V / kk;
			filter.b2 = (1.0 - ft + K2) * V / kk;
			filter.a1 = 2.0 * (-1.0 + V1) / kk;
			// kk − 2·ROOT2·c2 expands to 1 − ROOT2·c2 + c2², the same form Loshelv12dB writes out
			// directly.
			filter.a2 = (kk - 2.0 * ROOT2 * c2) / kk;
        }
        /// <summary>
        /// This mirrors Hishelv6dB. For a boost, c1 = k/V, so DC gain (b0+b1)/(1+a1) = k/c1 = V,
        /// and the gain at half the sample rate is 1. For a cut, k is multiplied by V.
        /// </summary>
        static public void Loshelv6dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
			double c1;
			double k = Math.Tan(Math.PI / samplerate * freq);
			double V = Math.Exp(LN10OVER20 * gain);
			if (V < 1.0) {
				c1 = k;
				k *= V;
			} else {
				c1 = k / V;
			}

			double vv = c1 + 1.0;
			filter.b0 = (k + 1.0) / vv;
			filter.b1 = (k - 1.0) / vv;
			filter.a1 = (c1 - 1.0) / vv;
			filter.a2 = 0;
			filter.b2 = 0;
        }
        /// <summary>
        /// At DC the numerator sums to 4k²/kk and the denominator to 4c2²/kk. For a boost, c2 =
        /// k/sqrt(V), so the DC gain is V. There is no V factor on the numerator, so the gain at
        /// half the sample rate stays 1.
        /// </summary>
        static public void Loshelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
			double c2, V1, K2;
			double k = Math.Tan(Math.PI / samplerate * freq);
			double V = Math.Exp(LN10OVER20 * gain);
			if (V < 1.0) {
				c2 = k;
				k *= Math.Sqrt(V);
			} else {
				c2 = k / Math.Sqrt(V);
			}
			V1 = c2 * c2;
			K2 = k * k;

			double kk = 1.0 + ROOT2 * c2 + V1;
			double ft = ROOT2 * k;
			filter.b0 = (1.0 + ft + K2) / kk;
			filter.b1 = 2.0 * (-1.0 + K2) / kk;
			filter.b2 = (1.0 - ft + K2) / kk;
			filter.a1 = 2.0 * (-1.0 + V1) / kk;
			filter.a2 = (1.0 - ROOT2 * c2 + V1) / kk;
        }
        /// <summary>
        /// c1 comes from the caller and scales the pre-warped corner. b0 + b1 = 0 gives zero gain
        /// at DC. At half the sample rate, b0 − b1 = 2/a equals 1 − a1 = 2/a, so the gain there is
        /// 1.
        /// </summary>
        static public void Hipass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
			double a;
			double c = Math.Tan(Math.PI / samplerate * freq);
			a = c1 * c + 1.0;
			filter.a1 = (a - 2.0)/a;
			filter.b0 = 1.0 / a;
			filter.b1 = -1.0 * filter.b0;
			filter.a2 = 0;
			filter.b2 = 0;
        }
        /// <summary>
        /// c1 and c2 come from the caller and shape the pole pair. The numerator c, −2c, c has a
        /// double zero at DC. c = (1 − a1 + a2)/4 makes numerator and denominator equal at half the
        /// sample rate, so the gain there is exactly 1.
        /// </summary>
        static public void Hipass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2,  float freq)
        {
			double c, cc, aa;
			double tan = Math.Tan(Math.PI / samplerate * freq);
			cc = tan * tan;

			aa = 1.0 + c1 * tan + c2 * cc;
			filter.a1 = 2.0 * (c2 * cc - 1.0) / aa;
			filter.a2 = (aa - c1 * tan * 2.0) / aa;

			c=(1.0 - filter.a1 + filter.a2)/4.0;
			filter.b0 = c;
			filter.b1 = -c * 2.0;
			filter.b2 = c;
        }
        /// <summary>
        /// b0 = b1 = t/a, so at DC the numerator 2t/a equals the denominator 1 + a1 = 2t/a and the
        /// gain is 1. b0 − b1 = 0 puts a zero at half the sample rate.
        /// </summary>
        static public void Lopass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
			double a, t;
			t = Math.Tan(Math.PI / samplerate * freq);
			a = t + c1;
			filter.a1 = (t - c1)/a;
			filter.a2 = 0;
			filter.b0 = t/a;
			filter.b1 = filter.b0;
			filter.b2 = 0;
        }
        /// <summary>
        /// This mirrors Hipass12dB. c = (1 + a1 + a2)/4 gives unity gain at DC, and c, 2c, c puts a
        /// double zero at half the sample rate. Here c2 multiplies the constant term rather than
        /// tan².
        /// </summary>
        static public void Lopass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2,  float freq)
        {
			double tan = Math.Tan(Math.PI / samplerate * freq);

			double tt = tan * tan;
			double aa = c2 + c1 * tan + tt;
			filter.a1 = 2.0 * (tt - c2) / aa;
			filter.a2 = (aa - c1 * tan * 2.0) / aa;

			double c=(1.0 + filter.a1 + filter.a2)/4.0;
			filter.b0 = c;
			filter.b1 = c * 2.0;
			filter.b2 = c;
        }
        /// <summary>
        /// The numerator a1 + z⁻¹ is the reverse of the denominator 1 + a1·z⁻¹, so the magnitude is
        /// 1 everywhere and freq only sets where the phase turns. For example, freq = fs/4 gives
        /// tan = 1 and a1 = 0.
        /// </summary>
        static public void Allpass1st(double samplerate, ref FILTERCOEFF filter, float freq)
        {
			double c1;
			double tana = Math.Tan(Math.PI / samplerate * freq);
			c1 = 1;
			filter.a1 = (tana - c1) / (tana + c1);
			filter.a2 = 0;
			filter.b0 = filter.a1;
			filter.b1 = 1;
			filter.b2 = 0;
        }
        /// <summary>
        /// b0, b1 and b2 are the denominator's coefficients 1, a1, a2 in reverse order, which gives
        /// unit magnitude. Only the local copy of quality is scaled by cos(omega). omega is then
        /// reused to hold 1/a0.
        /// </summary>
        static public void Allpass2nd(double samplerate, ref FILTERCOEFF filter, float freq, float quality)
        {
			double e;
			double omega = Math.PI / samplerate * freq;

			e = Math.Tan(omega);
			double p = e * e;
            quality = quality * (float)Math.Cos(omega);
			double hq = 1.0 / quality;
			omega = 1.0 / (1 + hq * e + p);

			filter.a1 = 2.0 * (p - 1.0) * omega;
			filter.a2 = (1.0 - hq * e + p) * omega;
			filter.b0 = filter.a2;
			filter.b1 = filter.a1;
			filter.b2 = 1.0;
        }
        /// <summary>
        /// Point 0 maps to 20 Hz and point nrofpoints−1 to 20 kHz, three decades apart on a log
        /// scale. For example, nrofpoints = 201 and i = 100 give 20·exp(100·ln1000/200) = 20·√1000
        /// ≈ 632 Hz.
        /// </summary>
        static public double GetFreqForPoint(int nrofpoints, int i) {
			return 20.0 * Math.Exp((double)i * Math.Log((double)(1000.0)) / (nrofpoints-1));
        }
        static public double GetFreqForPoint2(int nrofpoints, double i) {
			return 20.0 * Math.Exp(i * Math.Log((double)(1000.0)) / (nrofpoints-1));
        }
        /// <summary>
        /// This inverts GetFreqForPoint, rounding to the nearest point and clamping to
        /// 0..nrofpoints−1. For example, nrofpoints = 201 and freq = 1000 give ln(50)·200/ln(1000)
        /// ≈ 113.26; adding 0.5 and truncating gives 113.
        /// </summary>
        static public int GetPointForFreq(int nrofpoints, double freq) {
            int i = (int)(Math.Log(freq/20.0)*(nrofpoints-1) / Math.Log((double)(1000.0)) + 0.5);
            if (i < 0) return 0;
            if (i >= nrofpoints) return nrofpoints - 1;
            return i;
        }
        /// <summary>
        /// This returns the unrounded fractional position. Frequencies below 20 Hz give negative
        /// values, which clamp to 0.0.
        /// </summary>
        static public double GetPointForFreq2(int nrofpoints, double freq) {
            double i = Math.Log(freq/20.0)*(nrofpoints-1) / Math.Log((double)(1000.0));
            if (i < 0) return 0.0;
            // Values above n-1 are clamped to n-1.
            if (i > nrofpoints - 1) return nrofpoints - 1.0;
            return i;
        }
    }

    /// <summary>
    /// samplerate is read only inside InitializeCoeff, so it must be set before the tables are
    /// built. A later call with the same point count returns early and keeps the tables computed at
    /// the old rate.
    /// </summary>
    public class COEFF {
        public int nrofpoints;
        public List<double> sin_omega = new List<double>();
        public List<double> sin_2omega = new List<double>();
        public List<double> cos_omega = new List<double>();
        public List<double> cos_2omega = new List<double>();
        public double samplerate = 48000;

        public COEFF() {
        }

        public COEFF(int points) {
            InitializeCoeff(points);
        }

        /// <summary>
        /// The four lists are trimmed from index points onward, or padded with zeros, and then
        /// every entry is overwritten. The early return checks only the point count.
        /// </summary>
        public void InitializeCoeff(int points) {
            if (nrofpoints == points) return;
            nrofpoints = points;

            int i;
            int count = sin_omega.Count;
            if (count >= points) {
                sin_omega.RemoveRange(nrofpoints, count - nrofpoints);
                sin_2omega.RemoveRange(nrofpoints, count - nrofpoints);
                cos_omega.RemoveRange(nrofpoints, count - nrofpoints);
                cos_2omega.RemoveRange(nrofpoints, count - nrofpoints);
            } else if (count < nrofpoints) {
                for (i = count; i < points; ++i) {
                    sin_omega.Add(0.0);
                    sin_2omega.Add(0.0);
                    cos_omega.Add(0.0);
                    cos_2omega.Add(0.0);
                }
            }

            double lon1000 = Math.Log((double)(1000.0));
            for (i = 0; i < nrofpoints; ++i) {
                // f1 repeats GetFreqForPoint, and w1 = 2π·f1/samplerate. For example, point 0 at
                // 48000 gives f1 = 20 and w1 ≈ 0.002618 rad.
                double f1 = 20.0 * Math.Exp((double)i * lon1000 / (nrofpoints-1));
                double w1 = 2.0 * f1 * (Math.PI / samplerate);
                sin_omega[i] = Math.Sin(w1);
                sin_2omega[i] = Math.Sin(2.0 * w1);
                cos_omega[i] = Math.Cos(w1);
                cos_2omega[i] = Math.Cos(2.0 * w1);
            }
        }
    }
}
