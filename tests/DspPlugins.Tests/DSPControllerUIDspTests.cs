extern alias DSPControllerUI;

using Xunit;
using DSP = DSPControllerUI::DSP;

namespace DspPlugins.Tests
{
    /// <summary>The DSP panel's own DSP copy (035 DSPUtil.cs, DSP.cs): EQ band and crossover curves as its windows draw them.</summary>
    public class DSPControllerUIDspTests
    {
        // 601 points from 20 Hz to 20 kHz: point 200 is 200 Hz, 300 is about 632 Hz, 400 is 2 kHz.
        const int N = 601;

        [Fact]
        public void PeqCutAndABandSwitchedOffKeepsItsLastFilter()
        {
            var eq = new DSP.EQ();
            eq.Parameter(48000, false, DSP.FILTERTYPES.PEQ, 2000, -6, 2f, DSP.SLOPE_TYPES.NULL_SLOPE);
            var coeff = new DSP.COEFF(N);
            var pix = new DSP.PIXELS(N);
            pix.CalculateFilter(ref coeff, ref eq.filter);
            Assert.Equal(-6.0, pix.logM[400], 1);
            Assert.Equal(0.0, pix.logM[N - 1], 0);

            var before = eq.filter;
            eq.Parameter(48000, false, DSP.FILTERTYPES.OFF, 500, 3, 1f, DSP.SLOPE_TYPES.NULL_SLOPE);
            Assert.Equal(before, eq.filter);
        }

        [Fact]
        public void CrossoverBandPassesBetweenItsCorners()
        {
            var x = new DSP.XOVEREXPARAMETER();
            x.xover.hipass.type = DSP.XOVERTYPE.LINKWITZ_TWENTYFOUR_DB;
            x.xover.hipass.freq = 200;
            x.xover.lopass.type = DSP.XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB;
            x.xover.lopass.freq = 2000;
            var xover = new DSP.XOVER();
            xover.Parameter(48000, ref x);
            var coeff = new DSP.COEFF(N);
            var pix = new DSP.PIXELS(N);
            pix.CalculateXOver(ref coeff, ref xover);
            Assert.Equal(-6.0, pix.logM[200], 0);   // Linkwitz-Riley corner
            Assert.Equal(-3.0, pix.logM[400], 0);   // Butterworth corner
            Assert.Equal(0.0, pix.logM[300], 0);
            Assert.True(pix.logM[0] < -40);         // 24 dB/oct a decade below the high-pass corner
        }

        [Fact]
        public void FractionalPointAboveTheGridIsClampedToTheLastPoint()
        {
            Assert.Equal(N - 1, DSP.FA.GetPointForFreq2(N, 20200));
        }
    }
}
