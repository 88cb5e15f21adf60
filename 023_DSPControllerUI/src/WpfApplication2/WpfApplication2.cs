/*
 * Holds plain managed counterparts of some interop bit-mask types, without layout or marshaling
 * attributes. It also holds enums for switch states, preset slots, job functions and GPIO modes,
 * and fixed counts of jobs, channels, GPIO ports and state-flag bits.
 */
namespace WpfApplication2
{
    /// <summary>
    /// Uses the same field names as DSPControllerUI.MSTFLAGBITS, but the arrays have no fixed
    /// length, so code that creates one sizes each array itself.
    /// </summary>
    public struct STFLAGBITS
    {
        public byte[] devflags;
        public byte[] devinv;
        public byte[] srcmask;
        public byte[] srcinv;
        public byte[] srcflags;
        public byte[] chnmask;
        public byte[] chninv;
        public byte[] chnflags;
    }

    public enum ALARM_SWTICH_STATE
    {
        OFF,
        ON
    }

    public enum FAILOVER_SWTICH_STATE
    {
        OFF,
        ON,
        AUTO
    }

    public enum GENERIC_SWITCH_STATE
    {
        OFF,
        ON,
        FLIP
    }

    /// <summary>
    /// U01 is 0 through U20 at 19, so a user slot's value is its number minus one, and F01 is 20.
    /// </summary>
    public enum PRESET_SLOT
    {
        U01,
        U02,
        U03,
        U04,
        U05,
        U06,
        U07,
        U08,
        U09,
        U10,
        U11,
        U12,
        U13,
        U14,
        U15,
        U16,
        U17,
        U18,
        U19,
        U20,
        F01
    }
    
    public struct GPOBITS
    {
        public byte[] set;
        public byte[] clr;
    }

    public struct GPIOBITS
    {
        public byte[] mask;
        public byte[] inv;
    }

    /// <summary>
    /// The explicit values skip 4, so casting 4 gives an unnamed value for which Enum.IsDefined
    /// returns false.
    /// </summary>
    public enum RX_JOB_FUNCTION
    {
        NOTHING = 0,
        POWER = 1,
        PRESET = 2,
        MUTE = 3,
        ALARM = 5,
        GPO = 6
    }

    public enum GPIO_DIRECTION 
    { 
        IN, 
        OUT
    };
    
    /// <summary>
    /// ON is 0, so a default GPIO_STATE is ON.
    /// </summary>
    public enum GPIO_STATE 
    { 
        ON, 
        OFF
    };
    
    /// <summary>
    /// 6 is FAULT here but GPO in RX_JOB_FUNCTION, so the same number names different functions by
    /// direction.
    /// </summary>
    public enum TX_JOB_FUNCTION
    {
        NOTHING = 0,
        POWER = 1,
        PRESET = 2,
        MUTE = 3,
        ALARM = 5,
        FAULT = 6,
        GPI = 7
    }

    public enum AMP_GPIO_MODE
    {
        DigitalIn = 1,
        DigitalOut = 2,
    }

    public enum GPA_CFG_FUNCTION
    {
        AMP_GPA_FNCT_PRM = 0,
    }

    public static class GlobalDefines
    {
        public const int NR_OF_RX_JOBS = 10;
        public const int NR_OF_TX_JOBS = 10;
        public const int NR_OF_CHANNELS = 8;
        public const int NR_OF_AMP_GPIO_PORTS = 3;
        public const int NR_OF_STFLGS_AMP_DEV = 56;
        public const int NR_OF_STFLGS_AMP_SRC = 8;
        public const int NR_OF_STFLGS_AMP_CHN = 31;
    }
}
