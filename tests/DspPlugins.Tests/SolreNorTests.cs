/*
 * Checks that a new GPIO job's eight-channel mask starts all on, and that its bitfield view and
 * change notification follow a single checkbox.
 */
extern alias SolreNor;

using System.Linq;
using Xunit;
using Gpio = SolreNor::WpfApplication2;

namespace DspPlugins.Tests
{
    /// <summary>The SolreNor plug-in's non-visual GPIO job data (WpfApplication2).</summary>
    public class SolreNorTests
    {
        [Fact]
        public void JobChannelMaskStartsAllOnAndItsBitfieldFollowsTheCheckboxes()
        {
            var prm = new Gpio.JOB_PRM();
            Assert.True(prm.channelMask.All(c => c.BinaryFlag));
            Assert.Equal(Enumerable.Repeat(true, 8), prm.channelMaskAsBitfield);

            string changed = null;
            prm.PropertyChanged += (s, e) => changed = e.PropertyName;
            // Clearing channel 2 shows up at index 2 of the bitfield, and the job raises
            // PropertyChanged with the checkbox's property name.
            prm.channelMask[2].BinaryFlag = false;

            Assert.Equal(new[] { true, true, false, true, true, true, true, true }, prm.channelMaskAsBitfield);
            Assert.Equal("BinaryFlag", changed);
        }
    }
}
