/*
 * Computes coefficients for the single public filter field from the settings in the public eq
 * field. All three Parameter overloads end in CalculateEQFilterCoeff. Its ref parameters are bound
 * to those two fields, so its results land directly in them. Bypass gives filter FA.Through.
 * Otherwise type, and for shelf, pass and allpass types also slope, choose one FA call, with no
 * bounding of the values.
 */
namespace DSP
{
    public class EQ
    {
        public EQPARAMETER eq;
        public FILTERCOEFF filter;

        public EQ() { }

        /// <summary>
        /// Recomputes from eq as it stands; because eq is public, a caller can change single fields
        /// and then call this.
        /// </summary>
        public void Parameter(double samplerate)
        {
            CalculateEQFilterCoeff(samplerate, ref eq, ref filter);

        }

        /// <summary>
        /// Stores e in eq and recomputes; nothing is assigned back to e here.
        /// </summary>
        public void Parameter(double samplerate , ref EQPARAMETER e) 
        {
            eq = e;
            CalculateEQFilterCoeff(samplerate, ref eq, ref filter);
        }

        /// <summary>
        /// Sets every eq field from the arguments, so no setting from an earlier call carries over.
        /// </summary>
        public void Parameter(
			double samplerate,
			bool bypass,
			FILTERTYPES type,
			float freq,
			float gain,
			float quality,
			SLOPE_TYPES slope
		)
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
        /// The parameters shadow the fields of the same names. Every caller passes those fields, so
        /// the writes reach them.
        /// </summary>
        private void CalculateEQFilterCoeff(double samplerate, ref EQPARAMETER eq, ref FILTERCOEFF filter)
        {
            // Bypass is checked first, so type and slope are ignored while it is set.
            if (eq.bypass == true) { FA.Through(ref filter); return; }
            switch (eq.type)
            {
                case FILTERTYPES.HISHELV:
                    // Only SIX_DB_SLOPE and TWELVE_DB_SLOPE are handled; any other slope leaves
                    // filter as it was.
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Hishelv6dB(samplerate, ref filter, eq.freq, eq.gain); break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Hishelv12dB(samplerate, ref filter, eq.freq, eq.gain); break;
                        default: break;
                    }
                    break;
                case FILTERTYPES.LOSHELV:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Loshelv6dB(samplerate, ref filter, eq.freq, eq.gain); break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Loshelv12dB(samplerate, ref filter, eq.freq, eq.gain); break;
                        default: break;
                    }
                    break;
                case FILTERTYPES.PEQ:
                case FILTERTYPES.NOTCH:
                case FILTERTYPES.PROPORTIONAL_Q:
                case FILTERTYPES.CONSTANT_Q:
                case FILTERTYPES.BANDPASS:
                    // eq.type is forwarded so one call serves all five types; slope is not read.
                    FA.Parametric(samplerate, ref filter, eq.freq, eq.gain, eq.quality, eq.type);
                    break;
                case FILTERTYPES.HIPASS:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Hipass6dB(samplerate, ref filter, 1.0, eq.freq); break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            // Passes the reciprocal of quality: quality 0.5 gives 2.0, and quality
                            // 2 gives 0.5.
                            FA.Hipass12dB(samplerate, ref filter, 1.0 / eq.quality, 1, eq.freq); break;
                        default: break;
                    }
                    break;
                case FILTERTYPES.LOPASS:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Lopass6dB(samplerate, ref filter, 1.0, eq.freq); break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
                            FA.Lopass12dB(samplerate, ref filter, 1.0 / eq.quality, 1, eq.freq); break;
                        default: break;
                    }
                    break;
                case FILTERTYPES.ALLPASS:
                    switch (eq.slope)
                    {
                        case SLOPE_TYPES.SIX_DB_SLOPE:
                            FA.Allpass1st(samplerate, ref filter, eq.freq); break;
                        case SLOPE_TYPES.TWELVE_DB_SLOPE:
							FA.Allpass2nd(samplerate, ref filter, eq.freq, eq.quality);
							break;
                        default: break;
                    }
                    break;
				// The Q variants of the shelves pass eq.quality and ignore slope.
				case FILTERTYPES.LOSHELVQ:
					FA.loshelve(samplerate, ref filter, eq.freq, eq.gain, eq.quality);
					break;
				case FILTERTYPES.HISHELVQ:
					FA.hishelve(samplerate, ref filter, eq.freq, eq.gain, eq.quality);
					break;
                // An unlisted type leaves filter unchanged; it does not fall back to FA.Through.
                default: break;
            }
        }
    }
}
