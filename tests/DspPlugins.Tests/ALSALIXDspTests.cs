/*
 * Checks the ALSALIX plug-in's DSP code against known filter shapes. Each filter test sets
 * parameters on an EQ or XOVER, draws a 601-point magnitude curve, and checks dB values at chosen
 * points. The delay and axis tests call static helpers directly. Every curve uses a 48 kHz sample
 * rate. The point constants assume the axis spans three decades, so 200 points make one decade.
 */
extern alias ALSALIX;

using System;
using Xunit;
using DSP = ALSALIX::DSP;

namespace DspPlugins.Tests
{
    /// <summary>The ALSALIX plug-in's DSP code (011 DSP folder + DSP.Delay): EQ and crossover curves, delay units, the log axis.</summary>
    public class ALSALIXDspTests
    {
        // 601 points from 20 Hz to 20 kHz: point 400 is 2 kHz, point 200 is 200 Hz.
        const int N = 601, P2K = 400, P200 = 200;

        /// <summary>
        /// Draws a filter's magnitude over N points. The COEFF buffer and the PIXELS curve are both
        /// sized N, so curve indexes line up with P2K and P200.
        /// </summary>
        static DSP.PIXELS Response(DSP.FILTERCOEFF f)
        {
            var coeff = new DSP.COEFF(N);
            var pix = new DSP.PIXELS(N);
            pix.CalculateFilter(ref coeff, ref f);
            return pix;
        }

        [Fact]
        public void PeqBoostsItsCentreAndLeavesTheEndsFlat()
        {
            var eq = new DSP.EQ();
            eq.Parameter(48000, false, DSP.FILTERTYPES.PEQ, 2000, 6, 1.4f, DSP.SLOPE_TYPES.NULL_SLOPE);
            var pix = Response(eq.filter);
            // Point 0 is 20 Hz, about 6.6 octaves below the 2 kHz centre, and the test expects it
            // flat to one decimal.
            Assert.Equal(6.0, pix.logM[P2K], 1);
            Assert.Equal(0.0, pix.logM[0], 1);
        }

        [Fact]
        public void BypassGivesAFlatBandAndAMissingSlopeKeepsTheLastCoefficients()
        {
            var eq = new DSP.EQ();
            eq.Parameter(48000, true, DSP.FILTERTYPES.PEQ, 2000, 6, 1.4f, DSP.SLOPE_TYPES.NULL_SLOPE);
            // With bypass set, the same 6 dB boost must read 0 dB at 2 kHz to six decimals, so
            // bypass gives a unity curve and not a small leftover.
            Assert.Equal(0.0, Response(eq.filter).logM[P2K], 6);

            eq.Parameter(48000, false, DSP.FILTERTYPES.PEQ, 2000, 6, 1.4f, DSP.SLOPE_TYPES.NULL_SLOPE);
            // The high-pass below gets NULL_SLOPE, and the test expects eq.filter to still equal
            // the PEQ coefficients taken here.
            var before = eq.filter;
            eq.Parameter(48000, false, DSP.FILTERTYPES.HIPASS, 100, 0, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
            Assert.Equal(before, eq.filter);
        }

        [Fact]
        public void ShelfAndHighPassSlopesShapeTheCurve()
        {
            var eq = new DSP.EQ();
            eq.Parameter(48000, false, DSP.FILTERTYPES.LOSHELV, 200, -6, 0.7f, DSP.SLOPE_TYPES.TWELVE_DB_SLOPE);
            var shelf = Response(eq.filter);
            // Point 0 (20 Hz) is a decade below the 200 Hz shelf corner, so it should sit at the
            // full -6 dB. The last point (20 kHz) is two decades above and should be flat.
            Assert.Equal(-6.0, shelf.logM[0], 0);
            Assert.Equal(0.0, shelf.logM[N - 1], 1);

            // A Q of 0.707 makes this second-order high-pass Butterworth, which is the case the -3
            // dB corner check relies on.
            eq.Parameter(48000, false, DSP.FILTERTYPES.HIPASS, 200, 0, 0.707f, DSP.SLOPE_TYPES.TWELVE_DB_SLOPE);
            var hp = Response(eq.filter);
            Assert.Equal(-3.0, hp.logM[P200], 0);          // Butterworth: -3 dB at the corner
            Assert.InRange(hp.logM[0], -41, -39);           // a decade below: 12 dB/oct = 40 dB/decade
        }

        [Fact]
        public void LinkwitzCrossoverMeetsAtMinusSixDbAndThruStaysFlat()
        {
            var x = new DSP.XOVEREXPARAMETER();
            // Both halves use the same 2 kHz frequency and the same 24 dB Linkwitz-Riley type, so
            // each output should be -6.02 dB (half amplitude) at P2K.
            x.xover.hipass.type = x.xover.lopass.type = DSP.XOVERTYPE.LINKWITZ_TWENTYFOUR_DB;
            x.xover.hipass.freq = x.xover.lopass.freq = 2000;
            var xover = new DSP.XOVER();
            xover.Parameter(48000, ref x);
            var coeff = new DSP.COEFF(N);
            // The crossover curve keeps one row per output; index 0 is the high-pass side, as the
            // THRU check below shows.
            var pix = new DSP.XOVERPIXELS(N);
            pix.CalculateXOver(ref coeff, ref xover);
            Assert.Equal(-6.02, pix.logM[0][P2K], 1);
            Assert.Equal(-6.02, pix.logM[1][P2K], 1);
            // The two outputs are in phase at the crossover point (Linkwitz-Riley).
            Assert.Equal(pix.degPh[0][P2K], pix.degPh[1][P2K], 1);

            x.xover.hipass.type = DSP.XOVERTYPE.THRU;
            // Only the high-pass half is recomputed. THRU must then read exactly 0 dB at 20 Hz,
            // where the 24 dB high-pass had cut deeply.
            xover.HiPassParameter(48000, ref x);
            pix.CalculateXOver(ref coeff, ref xover);
            Assert.Equal(0.0, pix.logM[0][0], 6);
        }

        [Fact]
        public void DelayUnitsConvertWithTheTemperatureOnlyForDistances()
        {
            // 331.3 m/s at 0 degrees C, about 343.2 m/s at 20 degrees C.
            Assert.Equal(100.0, DSP.Delay.DelayInMS(34.32f, DSP.DELAYUNIT.MTR, 20), 1);
            // 33.13 m at 331.3 m/s is 0.1 s, so 100 ms at 0 degrees, matching 34.32 m at 20
            // degrees.
            Assert.Equal(100.0, DSP.Delay.DelayInMS(33.13f, DSP.DELAYUNIT.MTR, 0), 1);
            // Samples ignore the temperature: 48 samples read 1 ms, as at 48 kHz, even with 30
            // degrees passed.
            Assert.Equal(1.0, DSP.Delay.DelayInMS(48f, DSP.DELAYUNIT.SMP, 30), 4);
            // A round trip from feet to seconds and back at 15 degrees must return 12.5 to three
            // decimals, so both directions use the same speed of sound.
            float feet = DSP.Delay.DelayInUnit(DSP.Delay.DelayInSec(12.5f, DSP.DELAYUNIT.FEET, 15), DSP.DELAYUNIT.FEET, 15);
            Assert.Equal(12.5, feet, 3);
            var unit = DSP.DELAYUNIT.FEET;
            Assert.Equal("feet", DSP.Delay.GetDelayUnit(ref unit));
            // A unit value outside the enum gives no name text instead of throwing.
            unit = (DSP.DELAYUNIT)42;
            Assert.Equal("", DSP.Delay.GetDelayUnit(ref unit));
        }

        [Fact]
        public void LogFrequencyAxisMapsAndClampsPoints()
        {
            // Three decades over 600 steps is 200 points per decade, so point 400 is 20 Hz times
            // 10^2 = 2000 Hz.
            Assert.Equal(2000.0, DSP.FA.GetFreqForPoint(N, P2K), 6);
            Assert.Equal(P2K, DSP.FA.GetPointForFreq(N, 2000));
            // Frequencies below 20 Hz or above 20 kHz are clamped to the first and last point.
            Assert.Equal(0, DSP.FA.GetPointForFreq(N, 10));
            Assert.Equal(N - 1, DSP.FA.GetPointForFreq(N, 40000));
            // Just above 20 kHz the fractional point is clamped to the last index too.
            Assert.Equal(N - 1, DSP.FA.GetPointForFreq2(N, 20200));
        }
    }
}
