extern alias GraphicMILANO;

using Xunit;
using DSP = GraphicMILANO::DSP;

namespace DspPlugins.Tests
{
    /// <summary>The GraphicMILANO plug-in's graphic-EQ bands: the constant-Q and proportional-Q filter types its type box selects.</summary>
    public class GraphicMILANODspTests
    {
        // 601 points from 20 Hz to 20 kHz: point 400 is 2 kHz.
        const int N = 601, P2K = 400;

        static DSP.PIXELS Band(DSP.FILTERTYPES type, float gain)
        {
            var band = new DSP.EQ();
            band.Parameter(48000, false, type, 2000, gain, 4.3f, DSP.SLOPE_TYPES.NULL_SLOPE);
            var coeff = new DSP.COEFF(N);
            var pix = new DSP.PIXELS(N);
            pix.CalculateFilter(ref coeff, ref band.filter);
            return pix;
        }

        [Theory]
        [InlineData(DSP.FILTERTYPES.CONSTANT_Q)]
        [InlineData(DSP.FILTERTYPES.PROPORTIONAL_Q)]
        public void GraphicBandReachesItsGainAtTheCentreForBoostAndCut(DSP.FILTERTYPES type)
        {
            Assert.Equal(6.0, Band(type, 6).logM[P2K], 1);
            Assert.Equal(-6.0, Band(type, -6).logM[P2K], 1);
            Assert.Equal(0.0, Band(type, 6).logM[0], 1);
        }
    }
}
