/*
 * Checks how the CFG helpers turn GPIO parameter structures and debounce values into the texts the
 * configuration view shows, and how they parse debounce text back into device units.
 */
extern alias RCM28RemoteAmpsUINET;

using Xunit;
using UI = RCM28RemoteAmpsUINET::DSPControllerUI;

namespace DspPlugins.Tests
{
    /// <summary>The RCM28RemoteAmpsUINET plug-in's GPIO texts (CFG): what the configuration view shows for GPI/GPO parameters.</summary>
    public class RCM28RemoteAmpsUINETTests
    {
        [Fact]
        public void DspParameterTextNamesChannelsAndCommandAndDeviceCommandsDropTheChannels()
        {
            // Mask bits are read from the top of the first byte: 0xC0 sets the first two channels
            // and gives the range ChA-B, while 0x40 sets only the second, ChB.
            var prm = new UI.GPIOPRM_PRM { channelmask = new byte[] { 0xC0, 0 }, type = 2, idx = 3 };
            Assert.Equal("ChA-B.pilotgenenable", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));

            prm.channelmask[0] = 0x40; prm.type = 1; prm.idx = 2;
            Assert.Equal("ChB.pilotthreshold", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));
            // With type 1 the index picks a per-channel parameter; indexes 41 and 57 land in
            // Master EQ bands 7 and 9.
            prm.idx = 41;
            Assert.Equal("ChB.Master.Eq7.Type", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));
            prm.idx = 57;
            Assert.Equal("ChB.Master.Eq9.Quality", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));

            // Type 0 with an empty mask is a device command, so its text has no channel prefix.
            prm.channelmask[0] = 0; prm.type = 0; prm.idx = 5;
            Assert.Equal("AudioInput", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));
        }

        [Fact]
        public void StateFlagTextListsDeviceThenInputThenOutputFlags()
        {
            var prm = new UI.GPOPRM_STATEFLAGS
            {
                device = new byte[8] { 0x80, 0, 0, 0, 0, 0, 0, 0 },   // bit 0: POWER
                channel = new UI.CHANNELFLAGS[3],
            };
            // Every channel gets zeroed ic and oc arrays, so only the two flags set below should
            // appear in the text.
            for (int c = 0; c < 3; c++) { prm.channel[c].ic = new byte[8]; prm.channel[c].oc = new byte[8]; }
            prm.channel[1].oc[0] = 0x02;   // bit 6: MUTE
            prm.channel[0].ic[0] = 0x80;   // bit 0: PILOTFAIL
            Assert.Equal("POWER,PILOTFAIL,MUTE", UI.CFG.MakeStringFromGPIOPRM_PRM(ref prm));
        }

        [Fact]
        public void DebounceTimeConvertsDeviceUnitsBothWaysAndWrapsAt1024Units()
        {
            // One device unit is 16.384 ms. 6 units is 98.304 ms, shown as 98 ms. Parsing 100 ms
            // gives 100 / 16.384 = 6.1, kept as 6.
            Assert.Equal("98 ms", UI.CFG.DebounceTime(6));
            int units = -1;
            Assert.True(UI.CFG.DebounceTime("100", ref units));
            Assert.Equal(6, units);
            // The milliseconds of 1025 units come back as 1, because the unit count wraps at 1024
            // (1025 mod 1024).
            Assert.True(UI.CFG.DebounceTime((1025 * 16.384).ToString(), ref units));
            Assert.Equal(1, units);
            // Text that is not a number returns false and leaves units at its last value, 1.
            Assert.False(UI.CFG.DebounceTime("x", ref units));
            Assert.Equal(1, units);
        }
    }
}
