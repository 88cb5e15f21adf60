/*
 * Computes coefficients for the high-pass and low-pass sides of a crossover, each as a cascade of
 * up to four stages held in public fields. The high-pass side writes filter1, filter2, filter21
 * and filter22. The low-pass side writes filter3, filter4, filter23 and filter24. Parameter stores
 * the whole XOVEREXPARAMETER and runs both sides, while HiPassParameter and LoPassParameter store
 * it and run one side. Each side reads its own type and freq, and every type is built from 6 dB
 * and 12 dB stages, with FA.Through on stages it does not use.
 */
namespace DSP
{
    public class XOVER
    {
        /// <summary>
        /// The last parameter set given to any Parameter method; each side reads its own member,
        /// xover.hipass or xover.lopass.
        /// </summary>
        public XOVEREXPARAMETER xoverex;
        public FILTERCOEFF filter1;
        public FILTERCOEFF filter2;
        /// <summary>
        /// filter21 and filter22 are the third and fourth high-pass stages; filter23 and filter24
        /// are the third and fourth low-pass stages.
        /// </summary>
        public FILTERCOEFF filter21;
        public FILTERCOEFF filter22;
        public FILTERCOEFF filter3;
        public FILTERCOEFF filter4;
        public FILTERCOEFF filter23;
        public FILTERCOEFF filter24;

        public XOVER() { }

        /// <summary>
        /// Both calculations read xoverex after the assignment and pass its hipass and lopass
        /// members by ref.
        /// </summary>
        public void Parameter(double samplerate, ref XOVEREXPARAMETER x)
        {
            xoverex = x;
            // The two calls write disjoint sets of fields, so their order does not change the
            // result.
            CalculateXOverHiPassFilterCoeff(samplerate, ref xoverex.xover.hipass, ref filter1, ref filter2, ref filter21, ref filter22);
            CalculateXOverLoPassFilterCoeff(samplerate, ref xoverex.xover.lopass, ref filter3, ref filter4, ref filter23, ref filter24);
        }

		/// <summary>
		/// Overwrites all of xoverex, low-pass settings included, but recomputes only the high-pass
		/// stages. The low-pass fields can then hold coefficients for settings no longer stored.
		/// </summary>
		public void HiPassParameter(double samplerate, ref XOVEREXPARAMETER x)
		{
			xoverex = x;
			CalculateXOverHiPassFilterCoeff(samplerate, ref xoverex.xover.hipass, ref filter1, ref filter2, ref filter21, ref filter22);
		}

		/// <summary>
		/// The reverse of HiPassParameter: all of xoverex is replaced, but the high-pass stage
		/// fields keep their earlier coefficients.
		/// </summary>
		public void LoPassParameter(double samplerate, ref XOVEREXPARAMETER x)
		{
			xoverex = x;
			CalculateXOverLoPassFilterCoeff(samplerate, ref xoverex.xover.lopass, ref filter3, ref filter4, ref filter23, ref filter24);
		}

        /// <summary>
        /// filter1 to filter4 here are local names for whichever four fields the caller passes;
        /// from both callers that is filter1, filter2, filter21 and filter22, in that order.
        /// </summary>
        private void CalculateXOverHiPassFilterCoeff(
			double samplerate, 
			ref MXOVERFILTER xover, 
			ref FILTERCOEFF filter1, 
			ref FILTERCOEFF filter2, 
			ref FILTERCOEFF filter3, 
			ref FILTERCOEFF filter4
		)
        {
            // There is no default case: a type not listed leaves all four stages as they were.
            switch (xover.type)
            {
                case XOVERTYPE.THRU:
                    FA.Through(ref filter1);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// The 6 dB stages in the plain, Butterworth and Linkwitz types pass 1.0 as their
				// second argument; only Bessel types pass other values, such as 0.756.
				case XOVERTYPE.SIX_DB:
					FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
					FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// These eight cases differ only in the first argument, which is 1 divided by the
				// number in the case name. The 1 is promoted to double, so 1 / 0.5 = 2.0, 1 / 0.7
				// ≈ 1.4286 and 1 / 2.0 = 0.5.
				case XOVERTYPE.TWELVE_DB_Q_05:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 0.5, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_06:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 0.6, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_07:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 0.7, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_08:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 0.8, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_10:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 1.0, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_12:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 1.2, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_15:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 1.5, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.TWELVE_DB_Q_20:
                    FA.Hipass12dB(samplerate, ref filter1, 1 / 2.0, 1, xover.freq);
                    FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// Bessel 12 dB stages pass a third argument other than 1, for example 0.618 here.
				// Every Butterworth, Linkwitz and plain-Q 12 dB stage passes 1 or 1.0.
				case XOVERTYPE.BESSEL_TWELVE_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.3617, 0.618, xover.freq);
					FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.BUTTERWORTH_TWELVE_DB:
					FA.Hipass12dB(samplerate, ref filter1, FA.ROOT2, 1.0, xover.freq);
					FA.Through(ref filter2);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// The 12 dB slope comes from two identical 6 dB stages in cascade rather than from
				// one 12 dB stage.
				case XOVERTYPE.LINKWITZ_TWELVE_DB:
					FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
					FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// The 18 dB types put a 12 dB stage in filter1 and a 6 dB stage in filter2: 12 + 6
				// = 18.
				case XOVERTYPE.BESSEL_EIGHTEEN_DB:
					FA.Hipass12dB(samplerate, ref filter1, 0.9996, 0.4772, xover.freq);
					FA.Hipass6dB(samplerate, ref filter2, 0.756, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// Its stages use 1.0, 1.0 for the 12 dB stage and 1.0 for the 6 dB stage;
				// LINKWZ_THIRTYSIX_DB below uses two of each.
				case XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
					FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				case XOVERTYPE.BESSEL_TWENTYFOUR_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.3397, 0.4889, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 0.7743, 0.389, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// Two 12 dB stages with first arguments 1.8478 and 0.7654; LINKWZ_FOURTYEIGHT_DB
				// below uses each of these twice.
				case XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 0.7654, 1.0, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// Cascades two copies of the BUTTERWORTH_TWELVE_DB stage, for 12 + 12 = 24.
				case XOVERTYPE.LINKWITZ_TWENTYFOUR_DB:
					FA.Hipass12dB(samplerate, ref filter1, FA.ROOT2, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, FA.ROOT2, 1.0, xover.freq);
					FA.Through(ref filter3);
					FA.Through(ref filter4);
					break;
				// The 30 and 36 dB types keep filter1 as FA.Through and fill filter2 to filter4,
				// here 6 + 12 + 12 = 30. The 42 and 48 dB types use all four stages.
				case XOVERTYPE.BESSEL_THIRTY_DB:
					FA.Through(ref filter1);
					FA.Hipass6dB(samplerate, ref filter2, 0.6656, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.1402, 0.4128, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.6216, 0.3245, xover.freq);
					break;
				case XOVERTYPE.BESSEL_THIRTYSIX_DB:
					FA.Through(ref filter1);
					FA.Hipass12dB(samplerate, ref filter2, 1.2217, 0.3887, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 0.9686, 0.3505, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.5131, 0.2756, xover.freq);
					break;
				// 6 + 12 + 12 + 12 = 42, with the 6 dB stage in filter1.
				case XOVERTYPE.BESSEL_FOURTYTWO_DB:
					FA.Hipass6dB(samplerate, ref filter1, 0.5937, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 1.0944, 0.3395, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 0.8304, 0.3011, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.4332, 0.2381, xover.freq);
					break;
				// Four 12 dB stages, 4 × 12 = 48, with first arguments falling from 1.1112 to
				// 0.3728 and third arguments from 0.3162 to 0.2087.
				case XOVERTYPE.BESSEL_FOURTYEIGHT_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.1112, 0.3162, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 0.9754, 0.2979, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 0.7202, 0.2621, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.3728, 0.2087, xover.freq);
					break;
				case XOVERTYPE.BUTTER_THIRTY_DB:
					FA.Through(ref filter1);
					FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.618, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.618, 1.0, xover.freq);
					break;
				// Passes 1.4142 as a literal where the 12 and 24 dB Butterworth and Linkwitz cases
				// pass FA.ROOT2.
				case XOVERTYPE.BUTTER_THIRTYSIX_DB:
					FA.Through(ref filter1);
					FA.Hipass12dB(samplerate, ref filter2, 1.9319, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.4142, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.5176, 1.0, xover.freq);
					break;
				case XOVERTYPE.BUTTER_FOURTYTWO_DB:
					FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 1.8019, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.247, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.445, 1.0, xover.freq);
					break;
				// Four 12 dB stages with first arguments 1.9616, 1.6629, 1.1111 and 0.3902 and
				// third argument 1.0 throughout.
				case XOVERTYPE.BUTTER_FOURTYEIGHT_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.9616, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 1.6629, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.1111, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.3902, 1.0, xover.freq);
					break;
				// Two copies of each BUTTERWORTH_TWENTYFOUR_DB stage, ordered 1.8478, 1.8478,
				// 0.7654, 0.7654.
				case XOVERTYPE.LINKWZ_FOURTYEIGHT_DB:
					FA.Hipass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter2, 1.8478, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 0.7654, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 0.7654, 1.0, xover.freq);
					break;
				// Two copies of each BUTTERWORTH_EIGHTEEN_DB stage, for 6 + 6 + 12 + 12 = 36;
				// unlike the other 36 dB types, this one fills filter1.
				case XOVERTYPE.LINKWZ_THIRTYSIX_DB:
					FA.Hipass6dB(samplerate, ref filter1, 1.0, xover.freq);
					FA.Hipass6dB(samplerate, ref filter2, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter3, 1.0, 1.0, xover.freq);
					FA.Hipass12dB(samplerate, ref filter4, 1.0, 1.0, xover.freq);
					break;
			}
        }

        /// <summary>
        /// Mirrors the high-pass method: each case has the same constants and stage layout, with
        /// Lopass6dB and Lopass12dB in place of the high-pass calls. From both callers, filter1 to
        /// filter4 here are the fields filter3, filter4, filter23 and filter24.
        /// </summary>
        private void CalculateXOverLoPassFilterCoeff(
			double samplerate, 
			ref MXOVERFILTER xover, 
			ref FILTERCOEFF filter1, 
			ref FILTERCOEFF filter2, 
			ref FILTERCOEFF filter3, 
			ref FILTERCOEFF filter4
		)
        {
        // Also has no default case: an unlisted type keeps the previous low-pass coefficients in
        // all four stages.
        switch (xover.type)
        {
            case XOVERTYPE.THRU:
                FA.Through(ref filter1);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.SIX_DB:
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_05:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 0.5, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_06:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 0.6, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_07:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 0.7, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			// The same 1 / Q arithmetic as on the high-pass side, so this case passes 1 / 0.8 =
			// 1.25.
			case XOVERTYPE.TWELVE_DB_Q_08:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 0.8, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_10:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 1.0, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_12:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 1.2, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_15:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 1.5, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.TWELVE_DB_Q_20:
                FA.Lopass12dB(samplerate, ref filter1, 1 / 2.0, 1, xover.freq);
                FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.BESSEL_TWELVE_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.3617, 0.618, xover.freq);
				FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.BUTTERWORTH_TWELVE_DB:
				FA.Lopass12dB(samplerate, ref filter1, FA.ROOT2, 1.0, xover.freq);
				FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			// As on the high-pass side, two identical 6 dB stages make up the 12 dB slope.
			case XOVERTYPE.LINKWITZ_TWELVE_DB:
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.BESSEL_EIGHTEEN_DB:
				FA.Lopass12dB(samplerate, ref filter1, 0.9996, 0.4772, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 0.756, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.0, 1.0, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.BESSEL_TWENTYFOUR_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.3397, 0.4889, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 0.7743, 0.389, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			// The same two stages as on the high-pass side, with first arguments 1.8478 and
			// 0.7654.
			case XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 0.7654, 1.0, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			case XOVERTYPE.LINKWITZ_TWENTYFOUR_DB:
				FA.Lopass12dB(samplerate, ref filter1, FA.ROOT2, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, FA.ROOT2, 1.0, xover.freq);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				break;
			// filter1 here is the field filter3, which stays FA.Through for the 30 and 36 dB
			// types. The active stages go to filter4, filter23 and filter24.
			case XOVERTYPE.BESSEL_THIRTY_DB:
				FA.Through(ref filter1);
				FA.Lopass6dB(samplerate, ref filter2, 0.6656, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.1402, 0.4128, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.6216, 0.3245, xover.freq);
				break;
			case XOVERTYPE.BESSEL_THIRTYSIX_DB:
				FA.Through(ref filter1);
				FA.Lopass12dB(samplerate, ref filter2, 1.2217, 0.3887, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 0.9686, 0.3505, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.5131, 0.2756, xover.freq);
				break;
			case XOVERTYPE.BESSEL_FOURTYTWO_DB:
				FA.Lopass6dB(samplerate, ref filter1, 0.5937, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 1.0944, 0.3395, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 0.8304, 0.3011, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.4332, 0.2381, xover.freq);
				break;
			case XOVERTYPE.BESSEL_FOURTYEIGHT_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.1112, 0.3162, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 0.9754, 0.2979, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 0.7202, 0.2621, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.3728, 0.2087, xover.freq);
				break;
			case XOVERTYPE.BUTTER_THIRTY_DB:
				FA.Through(ref filter1);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.618, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.618, 1.0, xover.freq);
				break;
			case XOVERTYPE.BUTTER_THIRTYSIX_DB:
				FA.Through(ref filter1);
				FA.Lopass12dB(samplerate, ref filter2, 1.9319, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.4142, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.5176, 1.0, xover.freq);
				break;
			// A 6 dB stage in filter3 followed by three 12 dB stages: 6 + 12 + 12 + 12 = 42.
			case XOVERTYPE.BUTTER_FOURTYTWO_DB:
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 1.8019, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.247, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.445, 1.0, xover.freq);
				break;
			case XOVERTYPE.BUTTER_FOURTYEIGHT_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.9616, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 1.6629, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.1111, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.3902, 1.0, xover.freq);
				break;
			// Two copies of each 24 dB Butterworth stage, matching the high-pass
			// LINKWZ_FOURTYEIGHT_DB stage for stage.
			case XOVERTYPE.LINKWZ_FOURTYEIGHT_DB:
				FA.Lopass12dB(samplerate, ref filter1, 1.8478, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter2, 1.8478, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 0.7654, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 0.7654, 1.0, xover.freq);
				break;
			// Fills all four low-pass stages, two 6 dB stages then two 12 dB stages, as on the
			// high-pass side.
			case XOVERTYPE.LINKWZ_THIRTYSIX_DB:
				FA.Lopass6dB(samplerate, ref filter1, 1.0, xover.freq);
				FA.Lopass6dB(samplerate, ref filter2, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter3, 1.0, 1.0, xover.freq);
				FA.Lopass12dB(samplerate, ref filter4, 1.0, 1.0, xover.freq);
				break;
			}
        }
   }
}
