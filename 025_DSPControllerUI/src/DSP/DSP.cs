/*
 * Computes biquad filter coefficients into a FILTERCOEFF passed by ref, with one static method per
 * filter shape. It also maps between plot-point indices and a logarithmic 20 Hz to 20 kHz
 * frequency axis. Every design method writes all five fields b0, b1, b2, a1 and a2, so first-order
 * shapes set a2 and b2 to zero and one struct can hold any type. Taking the denominator as 1 +
 * a1·z⁻¹ + a2·z⁻², the gain checks below work out exactly. Gains arrive in dB and become linear
 * amplitude through exp(LN10OVER20·gain) = 10^(gain/20). Frequencies are prewarped as
 * tan(π·freq/samplerate). MGRAPHICSEQ is a byte-packed layout for a 31-band graphic EQ block used
 * with interop marshalling.
 */
using System;
using System.Runtime.InteropServices;

namespace DSP
{

public class FA 
    {
    /// <summary>
    /// ln(10)/20: exp(LN10OVER20·dB) gives 10^(dB/20), the linear amplitude, e.g. 6 dB gives about
    /// 1.995.
    /// </summary>
    public const double LN10OVER20 = 0.115129254;
    /// <summary>
    /// ln(10)/40, half of LN10OVER20, so exp(gain·LN10OVER40) is the square root of the linear
    /// gain.
    /// </summary>
    public const double LN10OVER40 = 0.057564627324851;
    public const double TWOTIMESPI = (2.0 * Math.PI);
    /// <summary>
    /// 10^(−0.6), the reciprocal of MAX_GAIN2 (0.2512 × 3.981 ≈ 1); under the exp(LN10OVER20·gain)
    /// conversion the pair is −12 dB and +12 dB. Only PROPORTIONAL_Q reads them.
    /// </summary>
    public const double MAX_GAIN1 = 0.2511886431509580;
    public const double MAX_GAIN2 = 3.98107170553497;
    /// <summary>
    /// √2; the literal 2.828427124 in Hishelv12dB is 2·ROOT2.
    /// </summary>
    public const double ROOT2 = 1.414213562;

    #region methods
    /// <summary>
    /// With b0 = 1 and every other coefficient 0 the output equals the input, so a stage set this
    /// way passes audio unchanged.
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
    /// Chooses one of five bell or band shapes by type; any value no case matches falls to default
    /// and is designed as PEQ. In PEQ, PROPORTIONAL_Q and CONSTANT_Q, quality is multiplied by
    /// cos(π·freq/samplerate), so the effective Q falls as freq nears Nyquist. In BANDPASS and
    /// NOTCH, quality enters directly. A quality of 0 makes the divisor zero and yields infinite or
    /// NaN coefficients.
    /// </summary>
    public static void Parametric(double samplerate, ref FILTERCOEFF filter, 
                                    double freq, double gain, double quality, FILTERTYPES type)
        {
        double aa, bb, cc, dd, ee, ff, gg, hh, ii, ll, mm, nn, oo, pp, qq, rr, ss, tt, uu, vv, ww, xx, yy, zz;

        switch (type)
		    {
		    default:
		    case FILTERTYPES.PEQ:
                // Bilinear prewarp, e.g. 1 kHz at 48 kHz gives tan(0.06545) ≈ 0.0655.
                gg = Math.Tan(Math.PI / samplerate * freq);
                hh = Math.Exp(LN10OVER20 * gain);
                ff = quality * Math.Cos(Math.PI / samplerate * freq);

                // Cut mirrors boost: for hh ≥ 1 the gain goes into the numerator term cc, for hh <
                // 1 into the denominator term bb. Both branches give cc/bb = hh, the linear gain
                // reached at freq, and −x dB is the exact inverse of +x dB. At 0 dB (hh = 1) cc =
                // bb, so b0 = 1, b2 = a2 and the response is flat.
                if (hh < 1.0)
                    {
                    cc = 1.0 / (ff);
                    bb = 1.0 / (ff * hh);
                    }
                else
                    {
                    cc = hh / (ff);
                    bb = 1.0 / (ff);
                    }

                ee = gg * gg;

                // aa is the a0 term; dividing every coefficient by it leaves the denominator with
                // a leading 1.
                aa = (1.0 + bb * gg + ee);

                filter.b0 = (1.0 + cc * gg + ee) / aa;
                filter.b1 = (2.0 * (-1.0 + ee)) / aa;
                filter.b2 = (1.0 - cc * gg + ee) / aa;

                // Numerator and denominator share the middle term 2(gg²−1)/aa, so a1 is copied
                // from b1.
                filter.a1 = filter.b1;
                filter.a2 = (1.0 - bb * gg + ee) / aa;
			    break;

		    case FILTERTYPES.PROPORTIONAL_Q:
                pp = Math.Tan(Math.PI / samplerate * freq);
                qq = Math.Exp(LN10OVER20 * gain);
                oo = quality * Math.Cos(Math.PI / samplerate * freq);

                // Same structure as PEQ, but the reference terms are scaled by MAX_GAIN1 or
                // MAX_GAIN2 instead of 1, so bandwidth changes with gain. mm/ll equals qq in both
                // branches, keeping the centre gain at qq. At 0 dB, qq = 1 takes the else branch
                // with mm = ll, and the section is flat.
                if (qq < 1.0)
                    {
                    mm = qq / (oo) / MAX_GAIN1;
                    ll = 1.0 / (oo * MAX_GAIN1);
                    }
                else
                    {
                    mm = MAX_GAIN2 / (oo);
                    ll = MAX_GAIN2 / (oo) / qq;
                    }

                nn = pp * pp;

                ii = (1.0 + ll * pp + nn);

                filter.b0 = (1.0 + mm * pp + nn) / ii;
                filter.b1 = (2.0 * (-1.0 + nn)) / ii;
                filter.b2 = (1.0 - mm * pp + nn) / ii;

                filter.a1 = filter.b1;
                filter.a2 = (1.0 - ll * pp + nn) / ii;
			    break;

		    case FILTERTYPES.CONSTANT_Q:
                rr = TWOTIMESPI * freq / samplerate;

                // ss is the square root of the linear gain. b0 and b2 use uu·ss while the a0 and
                // a2 terms use uu/ss, so the magnitude at freq is ss² = 10^(gain/20).
                ss = Math.Exp(gain * LN10OVER40);
                tt = ((quality) * Math.Cos((freq * Math.PI) / samplerate) / (ss));
                uu = Math.Sin(rr) / (2.0 * (tt));
                vv = (1.0 + (uu / ss));

                filter.b0 = (1.0 + (uu * ss)) / vv;
                filter.b1 = (-2.0 * Math.Cos(rr)) / vv;
                filter.b2 = (1.0 - (uu * ss)) / vv;

                filter.a1 = filter.b1;
                filter.a2 = (1.0 - (uu / ss)) / vv;
			    break;

		    // b1 = 0 and b2 = −b0 put zeros at z = 1 and z = −1, rejecting DC and Nyquist; ww
		    // scales the passband by the linear gain.
		    case FILTERTYPES.BANDPASS:
                ww = Math.Exp(LN10OVER20 * gain);
                xx = Math.Sin(Math.PI * freq / samplerate);
                yy = xx + (quality);

                filter.b0 = (xx / yy) * ww;
                filter.b1 = 0.0;
                filter.b2 = -1 * filter.b0;

                filter.a1 = -2.0 * (quality) * Math.Cos(TWOTIMESPI * freq / samplerate) / yy;
                filter.a2 = ((quality) - xx) / yy;
			    break;

		    // b2 = b0 and b1/b0 = dd/quality = −2·cos(2π·freq/samplerate), which places the
		    // numerator zeros on the unit circle at freq for full rejection there; zz scales the
		    // rest by the linear gain.
		    case FILTERTYPES.NOTCH:
                zz = Math.Exp(LN10OVER20 * gain);
                aa = Math.Sin(Math.PI * freq / samplerate);
                bb = Math.Cos(TWOTIMESPI * freq / samplerate);
                cc = (quality) + aa;
                dd = (-2.0 * (quality) * bb);

                filter.b0 = (quality) * zz / cc;
                filter.b2 = filter.b0;
                filter.b1 = (dd * zz) / cc;

                filter.a1 = dd / cc;
                filter.a2 = ((quality) - aa) / cc;
			    break;
		    }
	    }


    /// <summary>
    /// First-order high shelf stored in a biquad (a2 = b2 = 0). DC gain is dd·cc/aa and Nyquist
    /// gain is dd. Both branches make cc/aa = 1/dd, so DC stays at unity while the top reaches the
    /// linear gain; for cuts the corner is moved by dividing cc instead of multiplying aa.
    /// </summary>
    public static void Hishelv6dB(double samplerate, ref FILTERCOEFF filter,float freq, float gain)
        {
        double aa, bb, cc, dd, ee;

        cc = Math.Tan(Math.PI / samplerate * freq);
        dd = Math.Exp(LN10OVER20 * gain);

        if (dd < 1.0)
            {
            aa = cc;
            cc /= dd;
            }
        else
            {
            aa = cc * dd;
            }

        bb = aa + 1;
        filter.b0 = dd * (cc + 1) / bb;
        filter.b1 = dd * (cc - 1) / bb;

        filter.a1 = (aa - 1) / bb;
        filter.a2 = 0.0;
        filter.b2 = 0.0;
        }

    /// <summary>
    /// Second-order high shelf working with √G so the squared terms carry the full gain. DC gain
    /// works out to G·(g/aa)², which both branches set to 1, and Nyquist gain to G. E.g. +12 dB
    /// gives G ≈ 3.981, √G ≈ 1.995 and aa ≈ 1.995·g.
    /// </summary>
    public static void Hishelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
        double aa, bb, cc, dd, ee, ff;

        double g = Math.Tan(Math.PI / samplerate * freq);
        double G = Math.Exp(LN10OVER20 * gain);

        if (G < 1.0)
            {
            aa = g;
            g /= Math.Sqrt(G);
            }
        else
            {
            aa = g * Math.Sqrt(G);
            }

        bb = aa * aa;
        cc = g * g;
        dd = 1 + ROOT2*aa + bb;
        ee = ROOT2 * g;

        filter.b0 = G*(1+ee+cc)/dd;
        filter.b1 = G*2*(-1+cc)/dd;
        filter.b2 = G*(1-ee+cc)/dd;

        filter.a1 = 2*(-1+bb)/dd;
        // dd − 2·ROOT2·aa equals 1 − ROOT2·aa + aa², the same a2 form Loshelv12dB writes out.
        filter.a2 = (dd-2.828427124*aa)/dd;
        }


    /// <summary>
    /// First-order low shelf without the dd factor in front: DC gain is cc/aa, which both branches
    /// make equal to dd, and Nyquist gain is 1.
    /// </summary>
    public static void Loshelv6dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
        double aa, bb, cc, dd, ee;

        cc = Math.Tan(Math.PI / samplerate * freq);
        dd = Math.Exp(LN10OVER20 * gain);

        if (dd < 1.0)
            {
            aa = cc;
            cc *= dd;
            }
        else
            {
            aa = cc / dd;
            }

        bb = aa + 1;
        filter.b0 = (cc + 1) / bb;
        filter.b1 = (cc - 1) / bb;

        filter.a1 = (aa - 1) / bb;
        filter.a2 = 0.0;
        filter.b2 = 0.0;
        }


    /// <summary>
    /// DC gain is (g/aa)², set to G by both branches; at Nyquist numerator and denominator both sum
    /// to 4/dd, giving unity.
    /// </summary>
    public static void Loshelv12dB(double samplerate, ref FILTERCOEFF filter, float freq, float gain)
        {
        double aa, bb, cc, dd, ee, ff;

        double g = Math.Tan(Math.PI / samplerate * freq);
        double G = Math.Exp(LN10OVER20 * gain);

        if (G < 1.0)
            {
            aa = g;
            g *= Math.Sqrt(G);
            }
        else
            {
            aa = g / Math.Sqrt(G);
            }

        bb = aa * aa;
        cc = g * g;
        dd = 1 + ROOT2 * aa + bb;
        ee = ROOT2 * g;

        filter.b0 = (1 + ee + cc) / dd;
        filter.b1 = 2 * (-1 + cc) / dd;
        filter.b2 = (1 - ee + cc) / dd;

        filter.a1 = 2 * (-1 + bb) / dd;
        filter.a2 = (1 - 1.414213562 * aa + bb) / dd;
        }

    /// <summary>
    /// b1 = −b0 puts a zero at DC and Nyquist gain works out to exactly 1. c1 multiplies the
    /// prewarped frequency and so shifts the corner; with c1 = 1 and 1 kHz at 48 kHz, aa ≈ 1.0655,
    /// b0 ≈ 0.9385 and a1 ≈ −0.877.
    /// </summary>
    public static void Hipass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
        double aa, bb;
     
        bb = Math.Tan(Math.PI / samplerate * freq);
        aa = c1 * bb + 1;

        filter.a1 = (aa - 2) / aa;
        filter.b0 = 1 / aa;
        filter.b1 = -1 * filter.b0;

        filter.a2 = 0.0;
        filter.b2 = 0.0;
        }


    /// <summary>
    /// Denominator aa = 1 + c1·t + c2·t² with t the prewarped frequency, so c1 and c2 pick the
    /// alignment. The numerator b0(1, −2, 1) sums to 4·b0 at z = −1, and b0 = (1 − a1 + a2)/4 makes
    /// that equal the denominator, so Nyquist gain is exactly 1 with a double zero at DC.
    /// </summary>
    public static void Hipass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2, float freq)
        {
        double aa, bb, cc;

        cc = Math.Tan(Math.PI / samplerate * freq);
        bb = cc * cc;
        aa = 1.0 + c1 * cc + c2 * bb;

        filter.a1 = 2.0 * (c2 * bb - 1) / aa;
        // aa − 2·c1·cc equals 1 − c1·cc + c2·cc², the a2 term over the same a0.
        filter.a2 = (aa - c1*cc*2) / aa;

        filter.b0 = (1 - filter.a1 + filter.a2) / 4;
        filter.b1 = -2 * filter.b0;
        filter.b2 = filter.b0;
        }


    /// <summary>
    /// b1 = b0 puts a zero at Nyquist; DC gain is 2·bb/(aa + bb − c1), which is 1 because aa = bb +
    /// c1.
    /// </summary>
    public static void Lopass6dB(double samplerate, ref FILTERCOEFF filter, double c1, float freq)
        {
        double aa, bb;
     
        bb = Math.Tan(Math.PI / samplerate * freq);
        aa = bb + c1;

        filter.a1 = (bb - c1) / aa;
        filter.b0 = bb / aa;
        filter.b1 = filter.b0;

        filter.a2 = 0.0;
        filter.b2 = 0.0;
        }

    /// <summary>
    /// a0 = c2 + c1·t + t²; b0 = (1 + a1 + a2)/4 makes the numerator sum 4·b0 equal the denominator
    /// sum at z = 1, fixing DC gain at 1 with a double zero at Nyquist.
    /// </summary>
    public static void Lopass12dB(double samplerate, ref FILTERCOEFF filter, double c1, double c2, float freq)
        {
        double aa, bb, cc;

        cc = Math.Tan(Math.PI / samplerate * freq);
        bb = cc * cc;
        aa = c2 + c1 * cc + bb;

        filter.a1 = 2.0 * (bb - c2) / aa;
        filter.a2 = (aa - c1*cc*2) / aa;

        filter.b0 = (1 + filter.a1 + filter.a2) / 4;
        filter.b1 = 2 * filter.b0;
        filter.b2 = filter.b0;
        }


    /// <summary>
    /// The numerator (a1, 1) is the denominator (1, a1) reversed, which keeps the magnitude at 1
    /// for every frequency.
    /// </summary>
    public static void Allpass1st(double samplerate, ref FILTERCOEFF filter, float freq)
        {
        double aa, bb;

        bb = Math.Tan(Math.PI / samplerate * freq);
        aa = 1.0;

        filter.a1 = (bb - aa) / (bb + aa);
        filter.a2 = 0.0;
        filter.b0 = filter.a1;
        filter.b1 = 1.0;
        filter.b2 = 0.0;
        }


    public static void Allpass2nd(double samplerate, ref FILTERCOEFF filter, float freq, float quality)
        {
        double aa, bb, cc, dd;

        bb = Math.PI / samplerate * freq;
        aa = Math.Tan(bb);
        cc = aa * aa;

        // quality is a by-value copy; scaling it by cos(π·freq/samplerate) lowers the effective Q
        // toward Nyquist as in Parametric. A quality of 0 makes dd infinite.
        quality *= (float)Math.Cos(bb);
        dd = 1 / quality;

        bb = 1 / (1 + dd * aa + cc);
        filter.a1 = 2 * (cc - 1) * bb;
        filter.a2 = (1 - dd * aa + cc) * bb;
        // b0 = a2, b1 = a1 and b2 = 1 reverse the denominator, so the magnitude is 1 everywhere.
        filter.b0 = filter.a2;
        filter.b1 = filter.a1;
        filter.b2 = 1.0;
        }
 #endregion



    #region methods
    /// <summary>
    /// Places index i on a log axis from 20 Hz (i = 0) to 20 kHz (i = nrofpoints−1), a 1000:1 span.
    /// E.g. with 301 points, i = 150 gives 20·√1000 ≈ 632 Hz. nrofpoints must be at least 2.
    /// </summary>
    public static double GetFreqForPoint(int nrofpoints, int i)
        {
        return(20.0 * Math.Exp(i * Math.Log(1000) / (nrofpoints-1)));
        }


    /// <summary>
    /// Same mapping for a fractional index, giving frequencies between points.
    /// </summary>
    public static double GetFreqForPoint2(int nrofpoints, double i)
        {
        return(20.0 * Math.Exp(i * Math.Log(1000) / (nrofpoints-1)));
        }


    public static int GetPointForFreq(int nrofpoints, double freq)
        {
        int i;

        // Inverse of GetFreqForPoint, rounded by adding 0.5 before a cast that truncates toward
        // zero; 632 Hz with 301 points gives 150. The result is clamped to 0..nrofpoints−1.
        i = (int)(Math.Log(freq / 20.0) * (nrofpoints-1) / Math.Log(1000.0) + 0.5);

        if (i< 0) return(0);
        if (i >= nrofpoints) return(nrofpoints-1);

        return(i);
        }


    /// <summary>
    /// Fractional inverse used for placing markers between points. Values above nrofpoints-1
    /// are clamped to nrofpoints-1.
    /// </summary>
    public static double GetPointForFreq2(int nrofpoints, double freq)
        {
        double d;

        d = Math.Log(freq / 20.0) * (nrofpoints-1) / Math.Log(1000.0);

        // Frequencies below 20 Hz give a negative logarithm and return 0.
        if (d< 0.0) return(0);
        if (d > nrofpoints-1) return(nrofpoints-1);

        return(d);
        }
    #endregion
}

/// <summary>
/// With Pack = 1 there is no padding: 31 floats (124 bytes), quality (4), bypass (4), filter (1)
/// and dummy (3) make a 136-byte marshalled size fixed by field order and array sizes.
/// </summary>
[StructLayout(LayoutKind.Sequential,Pack=1)] public struct MGRAPHICSEQ
	{
	[MarshalAs(UnmanagedType.ByValArray, SizeConst = 31, ArraySubType=System.Runtime.InteropServices.UnmanagedType.R4)]
    public float[] v;
	public float quality;
	[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
    public byte[] bypass;
	public byte filter;
	[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
    public byte[] dummy;

    /// <summary>
    /// Allocates each array at its SizeConst length, which marshalling of ByValArray fields
    /// expects; the int argument is not read.
    /// </summary>
    public MGRAPHICSEQ(int a) {
     v = new float[31];
     filter=0;
     bypass = new byte[4];
        quality = 0.0f;
     dummy = new byte[3];
    }
    }
}
