/*
 * Holds the parameters shared by RX and TX jobs: preset, mute, power, alarm and failover
 * selections, GPO, GPIO and status-flag byte arrays, and an eight-channel mask. Each setter raises
 * its own property name. The constructor sizes the arrays and builds the channel checkboxes, then
 * subscribes to each checkbox.
 */
using System.Linq;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.IO;

#pragma warning disable 1720

namespace WpfApplication2
{
    public class JOB_PRM : BasePropertyClass
    {

        /// <summary>
        /// One checkbox per channel, bound to the UI; its order matches channelMaskAsBitfield.
        /// </summary>
        public List<CheckBoxBoolean> channelMask { get; set; }
        /// <summary>
        /// SizeConst 8 marshals this as an inline array of 8 bools, matching the 8 checkboxes the
        /// constructor builds.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public bool[] channelMaskAsBitfield;

        /// <summary>
        /// Each enum property starts at that enum's zero value, which is what new gives for an
        /// enum.
        /// </summary>
        private PRESET_SLOT selectedPreset_ = new PRESET_SLOT();
        public PRESET_SLOT selectedPreset
        {
            get { return selectedPreset_; }
            set { selectedPreset_ = value; NotifyPropertyChanged("selectedPreset"); }
        }
        private GENERIC_SWITCH_STATE muteState_ = new GENERIC_SWITCH_STATE();
        public GENERIC_SWITCH_STATE muteState
        {
            get { return muteState_; }
            set { muteState_ = value; NotifyPropertyChanged("muteState"); }
        }

        private GENERIC_SWITCH_STATE powerState_ = new GENERIC_SWITCH_STATE();
        public GENERIC_SWITCH_STATE powerState
        {
            get { return powerState_; }
            set { powerState_ = value; NotifyPropertyChanged("powerState"); }
        }

        private ALARM_SWTICH_STATE alarmState_ = new ALARM_SWTICH_STATE();
        public ALARM_SWTICH_STATE alarmState
        {
            get { return alarmState_; }
            set { alarmState_ = value; NotifyPropertyChanged("alarmState"); }
        }

        private FAILOVER_SWTICH_STATE failoverState_ = new FAILOVER_SWTICH_STATE();
        public FAILOVER_SWTICH_STATE failoverState
        {
            get { return failoverState_; }
            set { failoverState_ = value; NotifyPropertyChanged("failoverState"); }
        }

        private GPOBITS gpobits_ = new GPOBITS();
        public GPOBITS gpobits
        {
            get { return gpobits_; }
            set { gpobits_ = value; NotifyPropertyChanged("gpobits"); }
        }

        private GPIOBITS gpiobits_ =  new GPIOBITS();
        public GPIOBITS gpiobits
        {
            get { return gpiobits_; }
            set { gpiobits_ = value; NotifyPropertyChanged("gpiobits"); }
        }


        private STFLAGBITS stflagbits_ = new STFLAGBITS();
        public STFLAGBITS stflagbits
        {
            get { return stflagbits_; }
            set { stflagbits_ = value; NotifyPropertyChanged("stflagbits"); }
        }

        // enum listings for selectind drop down parameter lists
        public static IEnumerable<GENERIC_SWITCH_STATE> GenericSwitchStates { get { return EnumUtil.GetValues<GENERIC_SWITCH_STATE>(); } }
        public static IEnumerable<ALARM_SWTICH_STATE> AlarmSwitchStates { get { return EnumUtil.GetValues<ALARM_SWTICH_STATE>(); } }
        public static IEnumerable<FAILOVER_SWTICH_STATE> FailoverSwitchStates { get { return EnumUtil.GetValues<FAILOVER_SWTICH_STATE>(); } }
        public static IEnumerable<PRESET_SLOT> PresetSlots { get { return EnumUtil.GetValues<PRESET_SLOT>(); } }
        

        /// <summary>
        /// Writes go to the backing fields, so building the object raises no notifications. The GPO
        /// set and clear arrays and the GPIO mask and invert arrays get one byte each. The device
        /// flag arrays get seven bytes, the source arrays one, and the channel arrays four.
        /// </summary>
        public JOB_PRM()
        {
                        
            // allocate arrays
            gpobits_.set = new byte[1];
            gpobits_.clr = new byte[1];
            gpiobits_.mask = new byte[1];
            gpiobits_.inv = new byte[1];
            stflagbits_.devinv = new byte[7];
            stflagbits_.devflags = new byte[7];
            stflagbits_.srcinv = new byte[1];
            stflagbits_.srcmask = new byte[1];
            stflagbits_.srcflags = new byte[1];
            stflagbits_.chninv = new byte[4];
            stflagbits_.chnmask = new byte[4];
            stflagbits_.chnflags = new byte[4];
            // All 8 channels start enabled, so the bitfield starts as eight true values.
            channelMask = CheckBoxBoolean.Create(8);
            channelMaskAsBitfield = channelMask.Select(x => x.BinaryFlag).ToArray();
            // Unticking the third checkbox rebuilds the bitfield as [true, true, false, true,
            // true, true, true, true]. It then raises "BinaryFlag" with that checkbox as sender,
            // which RX_JOB and TX_JOB pass upward unchanged.
            foreach (var ch in channelMask)
                ch.PropertyChanged +=
                    (s, e) =>
                    {
                        // The bitfield is rebuilt from the list on every checkbox change, so it
                        // always mirrors the current checkbox states.
                        channelMaskAsBitfield = channelMask.Select(x => x.BinaryFlag).ToArray();
                        // forward notify to job 
                        NotifyAnyChanged(s, e.PropertyName);
                    };
        }
    }
}
