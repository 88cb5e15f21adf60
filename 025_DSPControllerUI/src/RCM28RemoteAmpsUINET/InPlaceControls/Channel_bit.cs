namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// Channel bits in the first byte of GPIPRM_TESTGEN.channelmask: 0x80 is channel A and 0x40
    /// channel B, as TestgeneratorParameter.SetParameter reads them back.
    /// </summary>
    public enum Channel_bit : byte
    {
        A_ENABLE = 0x80,
        B_ENABLE = 0x40,
    }
}
