using System;

namespace DSP {
#if !DSP_DELAY_ONLY // plug-ins that build their own XOVER (011 DSP/xover.cs) take only Delay from this file
	// A cross-over :
	// analogue XOver
	public class XOVER {
		public XOVEREXPARAMETER xoverex;
		public FILTERCOEFF filter1;
		public FILTERCOEFF filter2;
		public FILTERCOEFF filter3;
		public FILTERCOEFF filter4;	

		// Create the cross-over
		public XOVER() {
		}

		// Calculate the filter coefficient when the parameter is changed 
		// (it has to be called when the sample rate is changed too)
		public void Parameter(double samplerate, ref XOVEREXPARAMETER x) {
			// Coefficients are computed from the stored xoverex, not from x directly.
			// filter1/filter2 always belong to the high-pass and filter3/filter4 to the low-pass.
			xoverex = x;
			CalculateXOverHiPassFilterCoeff(samplerate, ref xoverex.xover.hipass, ref filter1, ref filter2);
			CalculateXOverLoPassFilterCoeff(samplerate, ref xoverex.xover.lopass, ref filter3, ref filter4);
		}

		// Calculate the filter coefficient when the parameter is changed 
		// (it has to be called when the sample rate is changed too)
		public void HiPassParameter(double samplerate, ref XOVEREXPARAMETER x) {
			// Only filter1 and filter2 are recalculated here; the low-pass stages keep their
			// values.
			xoverex = x;
			CalculateXOverHiPassFilterCoeff(samplerate, ref xoverex.xover.hipass, ref filter1, ref filter2);
		}

		// Calculate the filter coefficient when the parameter is changed 
		// (it has to be called when the sample rate is changed too)
		public void LoPassParameter(double samplerate, ref XOVEREXPARAMETER x) {
			// Only filter3 and filter4 are recalculated here.
			xoverex = x;
			CalculateXOverLoPassFilterCoeff(samplerate, ref xoverex.xover.lopass, ref filter3, ref filter4);
		}

		// Calculate the filter coefficient, xover high-pass filter part
		void CalculateXOverHiPassFilterCoeff(
		  double samplerate,
		  ref MXOVERFILTER xover,
		  ref FILTERCOEFF filter1,
		  ref FILTERCOEFF filter2) {
			switch (xover.type) {
			// filter1 and filter2 form a two-stage cascade. A stage a type does not need is set to
			// Through, so it passes the signal unchanged.
			case XOVERTYPE.THRU:	//'THRU ' :
				FA.Through(ref filter1);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.SIX_DB:	//'6dB ' :		
				FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_05:	//'12dBQ0.5' :	
				// The third argument is 1/Q: 2.0 gives Q 0.5, 1.6666... gives Q 0.6, and so on.
				// The fourth is 1.0 except in the Bessel cases.
				FA.Hipass12dB(samplerate, ref filter1, 2.0, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_06:	//'12dBQ0.6' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.6666666666666667, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_07:	//'12dBQ0.7' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.4285714285714286, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_08:	//'12dBQ0.8' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.25, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_10:	//'12dBQ1.0' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_12:	//'12dBQ1.2' :	
				FA.Hipass12dB(samplerate, ref filter1, 0.8333333333333334, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_15:	//'12dBQ1.5' :	
				FA.Hipass12dB(samplerate, ref filter1, 0.6666666666666666, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.TWELVE_DB_Q_20:	//'12dBQ2.0' :	
				FA.Hipass12dB(samplerate, ref filter1, 0.5, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.BESSEL_TWELVE_DB:	//'BS 12dB' :	
				// Bessel types use a second factor other than 1.0 together with their own 1/Q.
				// Each stage of a cascade has its own pair of values.
				FA.Hipass12dB(samplerate, ref filter1, 1.3617, 0.618, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.BUTTERWORTH_TWELVE_DB:	//'PB 12dB' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.414213562, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;
			case XOVERTYPE.LINKWITZ_TWELVE_DB:	//Linkwitz' :		
				// Linkwitz 12 dB is two identical first-order stages at the same frequency.
				FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
				break;
			case XOVERTYPE.BESSEL_EIGHTEEN_DB:	//'BS 18dB' :		
				FA.Hipass12dB(samplerate, ref filter1, 0.9996, 0.4772, xover.freq);
				FA.Hipass6dB(samplerate, ref filter2, 0.756, xover.freq);
				break;
			case XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB:	//'PB 18dB' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
				FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
				break;
			case XOVERTYPE.BESSEL_TWENTYFOUR_DB:	//'BS 24dB' :	
				FA.Hipass12dB(samplerate, ref filter1, 1.3397, 0.4889, xover.freq);
				FA.Hipass12dB(samplerate, ref filter2, 0.7743, 0.389, xover.freq);
				break;
			case XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB:	//'PB 24dB' :	
				// Butterworth 24 dB is made of two second-order stages with 1/Q = 1.8478 and
				// 0.7654, that is 2cos(pi/8) and 2cos(3pi/8). They are not equal, unlike LR 24dB
				// below.
				FA.Hipass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
				FA.Hipass12dB(samplerate, ref filter2, 0.7654, 1.0, xover.freq);
				break;
			case XOVERTYPE.LINKWITZ_TWENTYFOUR_DB:	//'LR 24dB' :	
				// LR 24dB is two identical Butterworth 12 dB stages (1/Q = sqrt 2) at the same
				// frequency.
				FA.Hipass12dB(samplerate, ref filter1, 1.414213562, 1.0, xover.freq);
				FA.Hipass12dB(samplerate, ref filter2, 1.414213562, 1.0, xover.freq);
				break;
			// An unknown type leaves both stages with their previous coefficients.
			default:
				break;
			}
		}

		// Calculate the filter coefficient, xover low-pass filter part
		void CalculateXOverLoPassFilterCoeff(
		  double samplerate,
		  ref MXOVERFILTER xover,
		  ref FILTERCOEFF filter1,
		  ref FILTERCOEFF filter2) {
			switch (xover.type) {
			case XOVERTYPE.THRU:	//'THRU ' :
				FA.Through(ref filter1);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.SIX_DB:	//'6dB ' :		
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_05:	//'12dBQ0.5' :	
				FA.Lopass12dB(samplerate, ref filter1, 2.0, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_06:	//'12dBQ0.6' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.6666666666666667, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_07:	//'12dBQ0.7' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.4285714285714286, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_08:	//'12dBQ0.8' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.25, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_10:	//'12dBQ1.0' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_12:	//'12dBQ1.2' :	
				FA.Lopass12dB(samplerate, ref filter1, 0.8333333333333334, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_15:	//'12dBQ1.5' :	
				FA.Lopass12dB(samplerate, ref filter1, 0.6666666666666666, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.TWELVE_DB_Q_20:	//'12dBQ2.0' :	
				FA.Lopass12dB(samplerate, ref filter1, 0.5, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.BESSEL_TWELVE_DB:	//'BS 12dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.3617, 0.618, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.BUTTERWORTH_TWELVE_DB:	//'PB 12dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.414213562, 1.0, xover.freq);
				FA.Through(ref filter2);
				break;

			case XOVERTYPE.LINKWITZ_TWELVE_DB:	//Linkwitz' :		
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				break;

			case XOVERTYPE.BESSEL_EIGHTEEN_DB:	//'BS 18dB' :		
				FA.Lopass12dB(samplerate, ref filter1, 0.9996, 0.4772, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 0.756, xover.freq);
				break;

			case XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB:	//'PB 18dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				break;

			case XOVERTYPE.BESSEL_TWENTYFOUR_DB:	//'BS 24dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.3397, 0.4889, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 0.7743, 0.389, xover.freq);
				break;

			case XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB:	//'PB 24dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 0.7654, 1.0, xover.freq);
				break;

			case XOVERTYPE.LINKWITZ_TWENTYFOUR_DB:	//'LR 24dB' :	
				FA.Lopass12dB(samplerate, ref filter1, 1.414213562, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 1.414213562, 1.0, xover.freq);
				break;

			default:
				break;
			}
		}
	}

#endif
	// Delay conversion class
	public class Delay {
		// fDelayFact : units per second (distances at the speed of sound at 0^C)
		static float[] fDelayFact = { 1000f, 48000f, 1086.9423f, 13043.307f, 331.3f, 33130f, 1000000.0f, 1.0f };
		// iTempComp : distance units are temperature compensated
		static bool[] iTempComp = { false, false, true, true, true, true, false, false };

		// delay -> sec
		// delay : delay
		// u     : unit
		// temp  : temperature(^C)
		public static float DelayInSec(float delay, DELAYUNIT u, float temp) {
			float d = delay / fDelayFact[(int)u];
			// Only distance units are corrected. Time and sample units pass through as they are.
			if (iTempComp[(int)u] == true)
				d /= (float)Math.Sqrt(1.0 + 0.0036609921288669233 * temp);
			return d;
		}

		// delay -> msec
		// delay : delay
		// u     : unit
		// temp  : temperature(^C)
		public static float DelayInMS(float delay, DELAYUNIT u, float temp) {
			// Temperature correction is applied once, inside DelayInSec.
			return 1000f * DelayInSec(delay, u, temp);
		}

		// delay -> u
		// delay : delay
		// u     : unit
		// temp  : temperature(^C)
		public static float DelayInUnit(float delay, DELAYUNIT u, float temp) {
			// This is the inverse of DelayInSec: the input is in seconds and the result is in unit
			// u, so a round trip at the same temp gives back the value, up to float rounding.
			float d = delay * fDelayFact[(int)u];
			if (iTempComp[(int)u] == true)
				d *= (float)Math.Sqrt(1.0 + 0.0036609921288669233 * temp);
			return d;
		}

		// Get the delay unit string
		public static string GetDelayUnit(ref DELAYUNIT unit) {
			switch (unit) {
			case DELAYUNIT.MS:
				return "ms";
			case DELAYUNIT.SMP:
				return "samples";
			case DELAYUNIT.FEET:
				return "feet";
			case DELAYUNIT.INCH:
				return "inch";
			case DELAYUNIT.MTR:
				return "mtr";
			case DELAYUNIT.CM:
				return "cm";
			case DELAYUNIT.US:
				return "us";
			case DELAYUNIT.SEC:
				return "s";
			default:
				// Any unlisted unit gets an empty label.
				return "";
			}
		}
	}
}
