/*
 * Computes coefficients for up to four filter stages, held in the public fields filter1 to
 * filter4, from the settings in the public eq field. Every Parameter overload ends in
 * CalculateAsymmetricEQFilterCoeff, which reads eq, so eq must hold the wanted settings before
 * that call. The ASYMMETRIC type fills all four stages as two pairs of low shelves. Every other
 * type fills only filter1 and calls FA.Through on the other three.
 */
namespace DSP
{
	public class AsymmetricEQ
	{
		public ASYMMETRICEQPARAMETER eq;
		public FILTERCOEFF filter1;
		public FILTERCOEFF filter2;
		public FILTERCOEFF filter3;
		public FILTERCOEFF filter4;

		public AsymmetricEQ() { }

		/// <summary>
		/// Recomputes from eq as it stands, with only the sample rate passed in; because eq is
		/// public, a caller can edit single fields first.
		/// </summary>
		public void Parameter(double samplerate)
		{
			CalculateAsymmetricEQFilterCoeff(samplerate);

		}

		/// <summary>
		/// Stores e in eq and recomputes; nothing is assigned back to e here.
		/// </summary>
		public void Parameter(double samplerate, ref ASYMMETRICEQPARAMETER e)
		{
			eq = e;
			CalculateAsymmetricEQFilterCoeff(samplerate);
		}

		public void Parameter(
			double samplerate,
			bool bypass,
			FILTERTYPES type,
			float freq1,
			float freq2,
			float gain,
			float quality1,
			float quality2,
			SLOPE_TYPES slope
		)
		{
			eq.bypass = bypass;
			eq.type = type;
			eq.freq1 = freq1;
			eq.freq2 = freq2;
			eq.gain = gain;
			eq.quality1 = quality1;
			eq.quality2 = quality2;
			eq.slope = slope;

			CalculateAsymmetricEQFilterCoeff(samplerate);
		}

		private void CalculateAsymmetricEQFilterCoeff(double samplerate)
		{
			// Bypass is checked before type, so all four stages get FA.Through and no other
			// setting is read.
			if (eq.bypass == true) 
			{ 
				FA.Through(ref filter1);
				FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
				return; 
			}

			if (eq.type == FILTERTYPES.ASYMMETRIC)
			{
				// Only this branch bounds its inputs: frequencies to 20..20000 and qualities to
				// 0.4..2.0. They are passed by ref, so any change is written into eq itself.
				FA.rangeFValue(ref eq.freq1, 20, 20000);
				FA.rangeFValue(ref eq.freq2, 20, 20000);
				FA.rangeFValue(ref eq.quality1, 0.4f, 2.0f);
				FA.rangeFValue(ref eq.quality2, 0.4f, 2.0f);

				// The gain is split in half: a gain of 12 puts -6 on both freq1 stages and +6 on
				// both freq2 stages.
				double d_gain = eq.gain / 2;
				// Both stages at one frequency derive their quality from a single setting. For
				// quality1 = 1.0 they get 0.272 + 0.2912 = 0.5632 and 1.7 - 0.28 = 1.42. Over
				// 0.4..2.0 the first runs 0.4..0.8352 and the second 0.4..3.12.
				FA.loshelve(samplerate, ref filter1, eq.freq1, -d_gain, eq.quality1 * 0.272 + 0.2912);
				FA.loshelve(samplerate, ref filter2, eq.freq1, -d_gain, eq.quality1 * 1.7 - 0.28);
				FA.loshelve(samplerate, ref filter3, eq.freq2, d_gain, eq.quality2 * 0.272 + 0.2912);
				FA.loshelve(samplerate, ref filter4, eq.freq2, d_gain, eq.quality2 * 1.7 - 0.28);
			}
			else
			{
				switch (eq.type)
				{
					case FILTERTYPES.HISHELV:
						// Only the two listed slopes are handled; any other slope leaves filter1
						// with the coefficients it held before.
						switch (eq.slope)
						{
							case SLOPE_TYPES.SIX_DB_SLOPE:
								FA.Hishelv6dB(samplerate, ref filter1, eq.freq1, eq.gain); break;
							case SLOPE_TYPES.TWELVE_DB_SLOPE:
								FA.Hishelv12dB(samplerate, ref filter1, eq.freq1, eq.gain); break;
							default: break;
						}
						break;
					case FILTERTYPES.LOSHELV:
						switch (eq.slope)
						{
							case SLOPE_TYPES.SIX_DB_SLOPE:
								FA.Loshelv6dB(samplerate, ref filter1, eq.freq1, eq.gain); break;
							case SLOPE_TYPES.TWELVE_DB_SLOPE:
								FA.Loshelv12dB(samplerate, ref filter1, eq.freq1, eq.gain); break;
							default: break;
						}
						break;
					case FILTERTYPES.PEQ:
					case FILTERTYPES.NOTCH:
					case FILTERTYPES.PROPORTIONAL_Q:
					case FILTERTYPES.CONSTANT_Q:
					case FILTERTYPES.BANDPASS:
						// These five types share one call, and eq.type is forwarded to it; slope
						// is not read.
						FA.Parametric(samplerate, ref filter1, eq.freq1, eq.gain, eq.quality1, eq.type);
						break;
					case FILTERTYPES.HIPASS:
						switch (eq.slope)
						{
							case SLOPE_TYPES.SIX_DB_SLOPE:
								FA.Hipass6dB(samplerate, ref filter1, 1.0, eq.freq1); break;
							case SLOPE_TYPES.TWELVE_DB_SLOPE:
								// The 12 dB pass types get the reciprocal of quality1, so a
								// quality of 0.5 passes 2.0.
								FA.Hipass12dB(samplerate, ref filter1, 1.0 / eq.quality1, 1, eq.freq1); break;
							default: break;
						}
						break;
					case FILTERTYPES.LOPASS:
						switch (eq.slope)
						{
							case SLOPE_TYPES.SIX_DB_SLOPE:
								FA.Lopass6dB(samplerate, ref filter1, 1.0, eq.freq1); break;
							case SLOPE_TYPES.TWELVE_DB_SLOPE:
								FA.Lopass12dB(samplerate, ref filter1, 1.0 / eq.quality1, 1, eq.freq1); break;
							default: break;
						}
						break;
					case FILTERTYPES.ALLPASS:
						switch (eq.slope)
						{
							case SLOPE_TYPES.SIX_DB_SLOPE:
								FA.Allpass1st(samplerate, ref filter1, eq.freq1); break;
							case SLOPE_TYPES.TWELVE_DB_SLOPE:
								FA.Allpass2nd(samplerate, ref filter1, eq.freq1, eq.quality1); break;
							default: break;
						}
						break;
					case FILTERTYPES.LOSHELVQ:
						FA.loshelve(samplerate, ref filter1, eq.freq1, eq.gain, eq.quality1);
						break;
					case FILTERTYPES.HISHELVQ:
						FA.hishelve(samplerate, ref filter1, eq.freq1, eq.gain, eq.quality1);
						break;
					default: break;
				}

				// These run after the switch even when type or slope matched no case and filter1
				// was left unchanged.
				FA.Through(ref filter2);
				FA.Through(ref filter3);
				FA.Through(ref filter4);
			}
		}
	}
}
