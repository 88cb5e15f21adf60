/*
 * Builds three WPF trees of Lock and Hide checkboxes: one for device-wide parameters, one for the
 * two input channels and one for the six output channels. It keeps these trees in step with the
 * lock and hide bit sets that travel to and from the hardware through
 * DeviceInterface.DeviceMessage. Items with a nonzero objid are leaves whose state is one bit in
 * the lockbits or hidebits array of device, inputbits[chan] or outputbits[chan]; items with objid
 * 0 are groups that keep their own block/bhide tri-state. OnTimer and the visibility handler push
 * bit sets into the checkboxes through SetItem, which also rolls the state up to each ancestor. A
 * click runs a GoDown pass over the clicked subtree, then a GoUp pass over its ancestors, then
 * writes the changed bit set back to the device, while the Loaded handlers set up checkboxes that
 * appear later.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;      // DLL support

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for FontPanelAccess.xaml
    /// </summary>
    public partial class FontPanelAccess : UserControl
    {
        // put MLOCKHIDEBITS in here since it doesn't change much...
        public DEVICE globaldevicedata;
        /// <summary>
        /// Lock and hide bit sets for the device tree; the visibility handler reads no cached data
        /// until hidebits here is non-null.
        /// </summary>
        private MLOCKHIDEBITS device;
        /// <summary>
        /// One bit set per input channel, indexed by an input item's chan; OnTimer refills entry k
        /// from the device's INPUTBITS reply for channel k.
        /// </summary>
        private MLOCKHIDEBITS[] inputbits = new MLOCKHIDEBITS[2];
        /// <summary>
        /// One bit set per output channel, indexed by an output item's chan; OnTimer refills entry
        /// k from the OUTPUTBITS reply for channel k.
        /// </summary>
        private MLOCKHIDEBITS[] outputbits = new MLOCKHIDEBITS[6];
        private bool enable_events=false;

        /// <summary>
        /// Builds all three trees up front and tags every item with a category and channel so the
        /// click handlers can find its bit set; other methods rely on child j of each root being
        /// channel j.
        /// </summary>
        public FontPanelAccess()
        {
            InitializeComponent();     
           
            // Labels for the 31 graphic EQ bands, picked by the band loop index further down, so
            // the array must keep at least 31 entries.
            string[] octavestr = { "20 Hz", "25 Hz", "31 Hz", "40 Hz", "50 Hz", "63 Hz", "80 Hz", "100 Hz","125 Hz",
									    "160 Hz", "200 Hz", "250 Hz", "315 Hz", "400 Hz", "500 Hz", "630 Hz", "800 Hz", "1kHz", "1.25 Hz",
										"1.6 kHz", "2 kHz", "2.5 kz", "3.15 kHz", "4 kHz", "5 kHz", "6.3 kHz", "8 kHz", "10 kHz", "12.5 kHz",
										"16 kHz", "20 kHz"};

            //
            // device 
            //
            LockHideParameterItem item = new LockHideParameterItem("Device Parameter", OBJECTS.MASTER, ref device, CATEGORY.DEVICE, 0);
            // master
            this.deviceparameterlist.Items.Add(item);
            // Device leaves use their own PARAMETERTYPES value as objid; the refresh loops scan
            // ids 0 through PRESETCONFIGURATION, so a device leaf outside that range is never
            // refreshed from the device.
            item.Items.Add(new LockHideParameterItem("Name", PARAMETERTYPES.NAME, ref device,CATEGORY.DEVICE,0));
            item.Items.Add(new LockHideParameterItem("AudioInput", PARAMETERTYPES.AUDIOINPUT_DEVICEINPUT, ref device, CATEGORY.DEVICE, 0));
            item.Items.Add(new LockHideParameterItem("Air Temperature", PARAMETERTYPES.TEMPERATURE_DEVICEINPUT, ref device, CATEGORY.DEVICE, 0));
            item.Items.Add(new LockHideParameterItem("Testgen.Mode", PARAMETERTYPES.TESTOSC_DEVICEINPUT, ref device, CATEGORY.DEVICE, 0));
            item.Items.Add(new LockHideParameterItem("Testgen.Freq", PARAMETERTYPES.TESTOSCFREQ_DEVCEDEVICEINPUT, ref device, CATEGORY.DEVICE, 0));
            item.Items.Add(new LockHideParameterItem("PresetTitle", PARAMETERTYPES.PRESETTITLE, ref device, CATEGORY.DEVICE, 0));
            item.Items.Add(new LockHideParameterItem("PresetConfiguration", PARAMETERTYPES.PRESETCONFIGURATION, ref device, CATEGORY.DEVICE, 0));

            //
            // input
            //
            item = new LockHideParameterItem("Input Parameter", OBJECTS.MASTER, ref inputbits[0], CATEGORY.INPUT, 0);
            // master
            this.inputparameterlist.Items.Add(item);
            // One identical subtree per input channel; OnTimer and GoDownInputLockBits reach
            // channel j with GetItemAt(j) on the input root.
            for (int j = 0; j < 2; j++)
            {
                // Group items such as this are built with OBJECTS.MASTER rather than a parameter
                // id; elsewhere an objid of 0 marks a group whose state lives in block/bhide
                // instead of in the bit arrays.
                LockHideParameterItem item2 = new LockHideParameterItem("Channel " + (j + 1).ToString(), OBJECTS.MASTER, ref inputbits[j], CATEGORY.INPUT, j);
                item.Items.Add(item2);
                LockHideParameterItem item3 = new LockHideParameterItem("MasterEQ", OBJECTS.MASTER, ref inputbits[j], CATEGORY.INPUT, j);
                item2.Items.Add(item3);
                // Ten parametric bands per input channel, each one six parameter ids apart from
                // the next.
                for (int i = 0; i < 10; i++)
                {
                    LockHideParameterItem item4 = new LockHideParameterItem("EQ " + (i + 1).ToString(), OBJECTS.MASTER, ref inputbits[j], CATEGORY.INPUT, j);
                    item3.Items.Add(item4);
                    // Each field's id is its base plus 6*i, so EQ 3 (i = 2) uses
                    // EQBYPASS_DEVICEINPUT + 12, EQFREQ_DEVICEINPUT + 12 and so on.
                    item4.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.EQBYPASS_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.EQTYPE_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Slope", PARAMETERTYPES.EQSLOPE_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Freq", PARAMETERTYPES.EQFREQ_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Gain", PARAMETERTYPES.EQGAIN_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Quality", PARAMETERTYPES.EQQUAL_DEVICEINPUT + 6 * i, ref inputbits[j], CATEGORY.INPUT, j));

                }
                item2.Items.Add(new LockHideParameterItem("GraphicEQ.Type", PARAMETERTYPES.GRAPHICEQTYPE_DEVICEINPUT, ref inputbits[j], CATEGORY.INPUT, j));
                item2.Items.Add(new LockHideParameterItem("GraphicEQ.Quality", PARAMETERTYPES.GRAPHICEQQUALITY_DEVICEINPUT, ref inputbits[j], CATEGORY.INPUT, j));
                // item3 is reused as the current group for each of the following sections under
                // the channel item.
                item3 = new LockHideParameterItem("GraphicEQ", OBJECTS.MASTER, ref inputbits[j], CATEGORY.INPUT, j);
                item2.Items.Add(item3);
                // Each graphic band takes two ids at a stride of 2: band i = 5 uses
                // GRAPHICEQBYPASS_DEVICEINPUT + 10 and GRAPHICEQGAIN_DEVICEINPUT + 10.
                for (int i = 0; i < 31; i++)
                {
                    item3.Items.Add(new LockHideParameterItem("Bypass (" + octavestr[i] + ")", PARAMETERTYPES.GRAPHICEQBYPASS_DEVICEINPUT + 2 * i, ref inputbits[j], CATEGORY.INPUT, j));
                    item3.Items.Add(new LockHideParameterItem("Gain (" + octavestr[i] + ")", PARAMETERTYPES.GRAPHICEQGAIN_DEVICEINPUT + 2 * i, ref inputbits[j], CATEGORY.INPUT, j));
                }
                item3 = new LockHideParameterItem("MasterDelay", OBJECTS.MASTER, ref inputbits[j], CATEGORY.INPUT, j);
                item2.Items.Add(item3);
                item3.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.MASTDELBYPASS_DEVICEINPUT, ref inputbits[j], CATEGORY.INPUT, j));
                item3.Items.Add(new LockHideParameterItem("Delay", PARAMETERTYPES.MASTDELDELAY_DEVICEINPUT, ref inputbits[j], CATEGORY.INPUT, j));
                // The input refresh loops stop at MUTE_DEVICEINPUT, so any input leaf with a
                // higher id would not be refreshed from the device.
                item2.Items.Add(new LockHideParameterItem("Mute", PARAMETERTYPES.MUTE_DEVICEINPUT, ref inputbits[j], CATEGORY.INPUT, j));

            }

            //
            // output
            //
            item = new LockHideParameterItem("Output Parameter", OBJECTS.MASTER, ref outputbits[0], CATEGORY.OUTPUT, 0);
            // master
            this.outputparameterlist.Items.Add(item);

            // Six output channels; child j of the output root is channel j and pairs with
            // outputbits[j].
            for (int j = 0; j < 6; j++)
            {
                // The channel item's chan is j, which the click handlers use to pick
                // outputbits[p.chan] when this item is clicked.
                LockHideParameterItem item2 = new LockHideParameterItem("Channel " + (j + 1).ToString(), OBJECTS.MASTER, ref outputbits[0], CATEGORY.OUTPUT, j);
                item.Items.Add(item2);
                item2.Items.Add(new LockHideParameterItem("AmpModel", PARAMETERTYPES.AMPMODEL, ref outputbits[j], CATEGORY.OUTPUT, j));
                item2.Items.Add(new LockHideParameterItem("AmpGain", PARAMETERTYPES.AMPGAIN, ref outputbits[j], CATEGORY.OUTPUT, j));
                item2.Items.Add(new LockHideParameterItem("Routing", PARAMETERTYPES.CHROUTE, ref outputbits[j], CATEGORY.OUTPUT, j));
                LockHideParameterItem item3 = new LockHideParameterItem("ArrayEQ", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);
                // Five array EQ bands at a stride of 6 ids, so band 5 (i = 4) uses AEQFREQ + 24.
                for (int i = 0; i < 5; i++)
                {
                    LockHideParameterItem item4 = new LockHideParameterItem("EQ " + (i + 1).ToString(), OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                    item3.Items.Add(item4);
                    item4.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.AEQBYPASS + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.AEQTYPE + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Slope", PARAMETERTYPES.AEQSLOPE + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Freq", PARAMETERTYPES.AEQFREQ + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Gain", PARAMETERTYPES.AEQGAIN + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Quality", PARAMETERTYPES.AEQQUAL + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                }

                item3 = new LockHideParameterItem("SpeakerEQ", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);
                // Six speaker EQ bands with the same stride of 6 ids per band.
                for (int i = 0; i < 6; i++)
                {
                    LockHideParameterItem item4 = new LockHideParameterItem("EQ " + (i + 1).ToString(), OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                    item3.Items.Add(item4);
                    item4.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.SEQBYPASS + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.SEQTYPE + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Slope", PARAMETERTYPES.SEQSLOPE + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Freq", PARAMETERTYPES.SEQFREQ + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Gain", PARAMETERTYPES.SEQGAIN + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                    item4.Items.Add(new LockHideParameterItem("Quality", PARAMETERTYPES.SEQQUAL + 6 * i, ref outputbits[j], CATEGORY.OUTPUT, j));
                }

                // XOver holds three sub-groups (high-pass, low-pass and delay), each with its own
                // leaves.
                item3 = new LockHideParameterItem("XOver", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);
                LockHideParameterItem item4a = new LockHideParameterItem("Hipass", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item3.Items.Add(item4a);
                item4a.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.HPTYPE, ref outputbits[j], CATEGORY.OUTPUT, j));
                item4a.Items.Add(new LockHideParameterItem("Freq", PARAMETERTYPES.HPFREQ, ref outputbits[j], CATEGORY.OUTPUT, j));
                LockHideParameterItem item4b = new LockHideParameterItem("Lopass", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item3.Items.Add(item4b);
                item4b.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.LPTYPE, ref outputbits[j], CATEGORY.OUTPUT, j));
                item4b.Items.Add(new LockHideParameterItem("Freq", PARAMETERTYPES.LPFREQ, ref outputbits[j], CATEGORY.OUTPUT, j));

                LockHideParameterItem item4c = new LockHideParameterItem("Delay", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item3.Items.Add(item4c);
                item4c.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.XODELBYPASS, ref outputbits[j], CATEGORY.OUTPUT, j));
                item4c.Items.Add(new LockHideParameterItem("Delay", PARAMETERTYPES.XODELDELAY, ref outputbits[j], CATEGORY.OUTPUT, j));

                item3 = new LockHideParameterItem("FIR", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);
                item3.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.FIRBYPASS, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("Filter", PARAMETERTYPES.FIRFILTER, ref outputbits[j], CATEGORY.OUTPUT, j));


                item3 = new LockHideParameterItem("ArrayDelay", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);

                item3.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.ARRAYDELBYPASS, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("Delay", PARAMETERTYPES.ARRAYDELDELAY, ref outputbits[j], CATEGORY.OUTPUT, j));


                item3 = new LockHideParameterItem("OutputDelay", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);

                item3.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.OUTPUTDELBYPASS, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("Delay", PARAMETERTYPES.OUTPUTDELDELAY, ref outputbits[j], CATEGORY.OUTPUT, j));

                item2.Items.Add(new LockHideParameterItem("Polarity", PARAMETERTYPES.POLARITY, ref outputbits[j], CATEGORY.OUTPUT, j));
                item2.Items.Add(new LockHideParameterItem("Mute", PARAMETERTYPES.MUTE_DEVICEOUTPUT, ref outputbits[j], CATEGORY.OUTPUT, j));
                item2.Items.Add(new LockHideParameterItem("Level", PARAMETERTYPES.LEVEL, ref outputbits[j], CATEGORY.OUTPUT, j));
                item2.Items.Add(new LockHideParameterItem("Trim", PARAMETERTYPES.TRIM, ref outputbits[j], CATEGORY.OUTPUT, j));

                // The output refresh loops scan ids 0 to 95, so every output leaf id must fall in
                // that range to be refreshed from the device.
                item3 = new LockHideParameterItem("Limiter", OBJECTS.MASTER, ref outputbits[j], CATEGORY.OUTPUT, j);
                item2.Items.Add(item3);

                item3.Items.Add(new LockHideParameterItem("Bypass", PARAMETERTYPES.LIMITERBYPASS, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("Type", PARAMETERTYPES.LIMITERTYPE, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("Threshold", PARAMETERTYPES.LIMITERTHRESH, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("AttackTime", PARAMETERTYPES.LIMITERATTACKTIME, ref outputbits[j], CATEGORY.OUTPUT, j));
                item3.Items.Add(new LockHideParameterItem("ReleaseTime", PARAMETERTYPES.LIMITERRELEASETIME, ref outputbits[j], CATEGORY.OUTPUT, j));
            }
        }

        /// <summary>
        /// Depth-first search of ic for the item whose objid equals objid. It sets that item's Lock
        /// and Hide checkboxes, either from bits for a leaf or from its own block/bhide for a
        /// group, then rolls the state up to its ancestors. It returns true after the first match,
        /// so only one item is updated per call, and callers call it once per id.
        /// </summary>
        bool SetItem(ItemCollection ic, ref MLOCKHIDEBITS bits, int objid)
        {
            bool set;

            foreach (LockHideParameterItem item in ic)
            {
                // Children are searched before the item itself, so a match inside an earlier
                // branch wins over a later sibling, and a hit anywhere below ends the whole
                // search.
                if (this.SetItem(item.Items, ref bits, objid)) return true;

                if (item.objid == objid)
                {

                    // A nonzero objid is a leaf whose state is one bit of the lock array; id 0 is
                    // a group, so its stored tri-state is used instead.
                    if (objid != 0)
                    {
                        set = BIT.getonebit(ref bits.lockbits, objid);
                    }
                    else
                    {
                        // Convert.ToBoolean turns a null (indeterminate) group state into false,
                        // so the group is shown unchecked here; GoUpLockBits then recomputes only
                        // its ancestors, not this item.
                        set = System.Convert.ToBoolean(item.block);
                    }
                    // find checkbox, set its value
                    CheckBox cb = item.Template.FindName("Lock", item) as CheckBox;
                    // The checkbox is looked up in the item's template; if none is found it is
                    // skipped here and Lock_Loaded sets it once it loads.
                    if (cb != null)
                    {
                        cb.IsChecked = set;
                    }
                    // Rolling up after every match keeps the group checkboxes consistent even when
                    // only a few ids in a subtree change.
                    this.GoUpLockBits(item, "Lock", set, ref bits);

                    // Same choice for the hide state: a leaf reads its bit in hidebits, a group
                    // uses bhide.
                    if (objid != 0)
                    {
                        set = BIT.getonebit(ref bits.hidebits, objid);
                    }
                    else
                    {
                        set = System.Convert.ToBoolean(item.bhide);
                    }
                    cb = item.Template.FindName("Hide", item) as CheckBox;
                    if (cb != null)
                    {
                        cb.IsChecked = set;
                    }
                    this.GoUpHideBits(item, "Hide", set, ref bits);
                    return true;
                }

            }
            // False tells a recursive caller to keep searching siblings; the top-level callers
            // ignore it, so an id with no matching item is simply skipped.
            return false;
        }

        /// <summary>
        /// When the control becomes visible, reapplies the cached bit sets to every checkbox
        /// without reading the device, range by range and channel by channel.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // A null device.hidebits means the device bit set has not been filled yet, so there is
            // nothing to show.
            if (((bool)e.NewValue) == true && device.hidebits != null)
            {
                // now is the time to go through the checkboxes and populate them with values, parent(s) will find children opinions....

                for (int j = 0; j <= (int)PARAMETERTYPES.PRESETCONFIGURATION; j++)
                    SetItem(this.deviceparameterlist.Items, ref device, j);

                // The input root is item 0 of its list and channel k is its child k, so each
                // channel subtree is matched against its own inputbits[k].
                LockHideParameterItem item = (LockHideParameterItem)this.inputparameterlist.Items.GetItemAt(0);
                for (int k = 0; k < 2; k++)
                {
                    LockHideParameterItem pitem = (LockHideParameterItem)item.Items.GetItemAt(k);
                    // Searching only inside one channel's subtree keeps the same id in the other
                    // channel from being matched; ids run from 0 to MUTE_DEVICEINPUT inclusive.
                    for (int j = 0; j <= (int)PARAMETERTYPES.MUTE_DEVICEINPUT; j++)
                        SetItem(pitem.Items, ref this.inputbits[k], j);
                }

                item = (LockHideParameterItem)this.outputparameterlist.Items.GetItemAt(0);
                for (int k = 0; k < 6; k++)
                {
                    LockHideParameterItem pitem = (LockHideParameterItem)item.Items.GetItemAt(k);
                    // Output ids 0 to 95 inclusive, the same 96 ids that OnTimer scans.
                    for (int j = 0; j <= 95; j++)
                        SetItem(pitem.Items, ref this.outputbits[k], j);
                }
            }
          
        }


        /// <summary>
        /// Polling entry point that reads the device, both input and all six output bit sets from
        /// the device, one request each. Only reads that return 1 are pushed into the checkboxes,
        /// so one failed read leaves the other trees' display as it was.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            // check that the lockhide bits match what we think they are
            // this just checks all the checkboxes and it won't happen if you are changing things at the same time because of event block

            if (DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.DEVICEBITS, 0, 0, ref device) == 1)
            {
                // Same id range as the visibility handler, written as < PRESETCONFIGURATION + 1.
                for (int j = 0; j < (int)PARAMETERTYPES.PRESETCONFIGURATION + 1; j++)
                    SetItem(this.deviceparameterlist.Items, ref device, j);
            }

            LockHideParameterItem item = (LockHideParameterItem)this.inputparameterlist.Items.GetItemAt(0);
            for (int k = 0; k < 2; k++)
            {
                LockHideParameterItem pitem = (LockHideParameterItem)item.Items.GetItemAt(k);
                // A failed read for channel k skips only that channel's refresh; the other
                // channels are still read.
                if (DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.INPUTBITS, k, 0, ref this.inputbits[k]) == 1)
                {
                    for (int j = 0; j < ((int)PARAMETERTYPES.MUTE_DEVICEINPUT + 1); j++)
                        SetItem(pitem.Items, ref this.inputbits[k], j);
                }
            }

            item = (LockHideParameterItem)this.outputparameterlist.Items.GetItemAt(0);
            for (int k = 0; k < 6; k++)
            {
                LockHideParameterItem pitem = (LockHideParameterItem)item.Items.GetItemAt(k);
                if (DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.OUTPUTBITS, k, 0, ref this.outputbits[k]) == 1)
                {
                    // 96 ids, matching the 0 to 95 range in the visibility handler.
                    for (int j = 0; j < 96; j++)
                        SetItem(pitem.Items, ref this.outputbits[k], j);
                }
            }
            // Always 0, whether or not any read succeeded.
            return 0;
        }

        /// <summary>
        /// Recomputes the lock tri-state of each ancestor of p from its direct children: all set
        /// gives true, none gives false, and a mix gives null (indeterminate). It then recurses
        /// upward. Leaf children are read from bits, so bits must be the bit set of p's channel.
        /// </summary>
        void GoUpLockBits(LockHideParameterItem p, string button, bool set, ref MLOCKHIDEBITS bits)
        {
            // automatically update rollups

            LockHideParameterItem pp = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
            // The root's logical parent is the TreeView rather than an item, so the climb stops
            // there.
            if (pp == null) return ;
            // count tallies the children that are set and is later compared with the child count.
            int count = 0;
            foreach (LockHideParameterItem pitem in pp.Items)
            {
                if (pitem.objid != 0)
                {
                    // leaf
                    set = BIT.getonebit(ref bits.lockbits, pitem.objid);
                }
                else
                {
                    // An indeterminate group child adds more than the child count, so count can no
                    // longer equal the child count or 0 and the parent ends up null; with 4
                    // children and one null group, count is at least 5.
                    if (pitem.block == null) 
                        count += pp.Items.Count + 1;   // null means indeterminate since we don't know how to resolve it
                    else
                        set = System.Convert.ToBoolean(pitem.block);
                }
                // For a null group child, set still holds the previous value, but the outcome no
                // longer changes because count is already past the child count.
                if (set == true)
                {
                    count++;
                }
            }
            if (pp.Items.Count != 0)
            {
                // Worked case: 6 leaf children with 3 lock bits set gives count 3, which is
                // neither 6 nor 0, so the parent becomes indeterminate.
                if (count == pp.Items.Count)
                {
                    pp.block = true;
                }
                else if (count == 0)
                {
                    pp.block = false;
                }
                else
                {
                    pp.block = null;
                }
                // The parent's checkbox mirrors the new tri-state, including null for
                // indeterminate.
                CheckBox c = pp.Template.FindName(button, pp) as CheckBox;
                if (c != null) c.IsChecked = pp.block;
            }

            // set is passed on only as a starting value; each level recomputes from its own
            // children.
            this.GoUpLockBits(pp, button, set, ref bits);
         
        }
        /// <summary>
        /// Hide counterpart of GoUpLockBits, reading hidebits for leaves and bhide for groups and
        /// storing the roll-up in bhide.
        /// </summary>
        void GoUpHideBits(LockHideParameterItem p, string button, bool set, ref MLOCKHIDEBITS bits)
        {
            // automatically update rollups

            LockHideParameterItem pp = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
            if (pp == null) return;
            int count = 0;
            foreach (LockHideParameterItem pitem in pp.Items)
            {

                if (pitem.objid != 0)
                {
                    // leaf
                    set = BIT.getonebit(ref bits.hidebits, pitem.objid);
                }
                else
                {
                    // Same overshoot as in the lock version: a null bhide child forces the parent
                    // to indeterminate.
                    if (pitem.bhide == null)
                        count += pp.Items.Count + 1;   // null means indeterminate since we don't know how to resolve it
                    else
                        set = System.Convert.ToBoolean(pitem.bhide);
                }

                if (set == true)
                {
                    count++;
                }

            }
            if (count == pp.Items.Count)
            {
                pp.bhide = true;
            }
            else if (count == 0)
            {
                pp.bhide = false;
            }
            else
            {
                pp.bhide = null;
            }
            CheckBox c = pp.Template.FindName(button, pp) as CheckBox;
            if (c != null) c.IsChecked = pp.bhide;
            // Climbs until the parent is no longer an item, as in GoUpLockBits.
            this.GoUpHideBits(pp, button, set, ref bits);

        }

        /// <summary>
        /// Sets the lock state on p and on every item below it: groups get block, leaves get their
        /// bit in bits.lockbits, and every checkbox is updated. Because one bits value is used for
        /// the whole subtree, p must lie within a single channel.
        /// </summary>
        void GoDownLockBits(LockHideParameterItem p, string button, bool set, ref MLOCKHIDEBITS bits)
        {
            // start at a point in the tree and update all nodes down the tree
            // this can update a branch, a specific leaf or a complete tree...
            if (p.objid == 0)
            {
                // Groups get a definite value, which clears any indeterminate state left in the
                // subtree.
                p.block = set;
            }
            else
            {
                // update lock bits if it isn't null
                if (bits.lockbits != null)
                    BIT.setonebit(ref bits.lockbits, p.objid, set);
            }
            // find checkbox, set its value
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            // Checkboxes not found in an item's template are skipped; Lock_Loaded sets them later.
            if (c != null)  c.IsChecked = set;

            // descend
            foreach (LockHideParameterItem pitem in p.Items)
            {
                // Recursion reaches every descendant, so stamping a channel item covers every leaf
                // of that channel.
                this.GoDownLockBits(pitem, button, set, ref bits);
            }

        }
        /// <summary>
        /// Hide counterpart of GoDownLockBits, writing bhide for groups and hidebits for leaves.
        /// </summary>
        void GoDownHideBits(LockHideParameterItem p, string button, bool set, ref MLOCKHIDEBITS bits)
        {
            // start at a point in the tree and update all nodes down the tree
            // this can update a branch, a specific leaf or a complete tree...
            if (p.objid == 0)
            {
                p.bhide = set;
            }
            else
            {
                 // update hide bits if it isn't null
                if (bits.hidebits != null)
                    BIT.setonebit(ref bits.hidebits, p.objid, set);
            }
           
            // find checkbox, set its value
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            if (c != null)  c.IsChecked = set;

            // descend
            foreach (LockHideParameterItem pitem in p.Items)
            {
                this.GoDownHideBits(pitem, button, set, ref bits);
            }
        }
        /// <summary>
        /// The output root spans six channels, each with its own bit set, so one GoDownLockBits
        /// call cannot handle it. This method sets the root, then descends into child j with
        /// outputbits[j].
        /// </summary>
        void GoDownOutputLockBits(LockHideParameterItem p, string button, bool set)
        {
            // we know this is a top tree node
            p.block = set;
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            if (c != null) c.IsChecked = set;
            LockHideParameterItem p2;
            // output
            for (int j = 0; j < 6; j++)
            {
                p2 = (LockHideParameterItem)p.Items.GetItemAt(j);
                // Relies on child j of the root being channel j, in the order the constructor
                // built them.
                this.GoDownLockBits(p2, button, set, ref this.outputbits[j]);
            }

        }
        /// <summary>
        /// Input root counterpart of GoDownOutputLockBits, covering the two input channels with
        /// inputbits[j].
        /// </summary>
        void GoDownInputLockBits(LockHideParameterItem p, string button, bool set)
        {
            // we know this is a top tree node
            p.block = set;
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            if (c != null) c.IsChecked = set;
            LockHideParameterItem p2;
            // input
            for (int j = 0; j < 2; j++)
            {
                p2 = (LockHideParameterItem)p.Items.GetItemAt(j);
                this.GoDownLockBits(p2, button, set, ref this.inputbits[j]);
            }
        }
        /// <summary>
        /// Hide version for the output root; channel j gets outputbits[j].
        /// </summary>
        void GoDownOutputHideBits(LockHideParameterItem p, string button, bool set)
        {
            // we know this is a top tree node
            p.bhide = set;
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            if (c != null) c.IsChecked = set;

            LockHideParameterItem p2;
            // output
            for (int j = 0; j < 6; j++)
            {
                p2 = (LockHideParameterItem)p.Items.GetItemAt(j);
                this.GoDownHideBits(p2, button, set, ref this.outputbits[j]);
            }

        }
        /// <summary>
        /// Hide version for the input root; channel j gets inputbits[j].
        /// </summary>
        void GoDownInputHideBits(LockHideParameterItem p, string button, bool set)
        {
            // we know this is a top tree node
            p.bhide = set;
            CheckBox c = p.Template.FindName(button, p) as CheckBox;
            if (c != null) c.IsChecked = set;

            LockHideParameterItem p2;
            // input
            for (int j = 0; j < 2; j++)
            {
                p2 = (LockHideParameterItem)p.Items.GetItemAt(j);
                this.GoDownHideBits(p2, button, set, ref this.inputbits[j]);
            }
        }

        /// <summary>
        /// Handles a Lock checkbox click: it finds the item that owns the checkbox, stamps the new
        /// value down its subtree, recomputes the ancestors, and writes the changed bit set or sets
        /// to the device.
        /// </summary>
        private void Lock_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // The checkbox lives in the item's control template, so TemplatedParent is the tree
            // item it belongs to.
            LockHideParameterItem p = c.TemplatedParent as LockHideParameterItem;
            // A null IsChecked converts to false, so the stamped value is always definite.
            bool check = System.Convert.ToBoolean(c.IsChecked);
            LockHideParameterItem p2;
            switch (p.cat)
            {
                case (CATEGORY.DEVICE):
                    // Down comes before up because the ancestor roll-up reads the leaf bits, which
                    // must already hold the new value.
                    GoDownLockBits(p, "Lock", check, ref this.device);
                    GoUpLockBits(p, "Lock", check, ref this.device);
                    // The whole device bit set is written once, after both passes, so the device
                    // receives the final bits.
                    DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICEBITS, 0, 0, ref this.device);

                    break;
                case (CATEGORY.INPUT):
                    // A parent that is not an item means p is the input root, which spans both
                    // channels.
                    p2 = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
                    if (p2 == null)
                    {
                        this.GoDownInputLockBits(p, "Lock", check);
                        // Both channel bit sets are written because the root change touched each
                        // of them.
                        for (int jj = 0; jj < 2; jj++)
                            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.INPUTBITS, jj, 0, ref this.inputbits[jj]);
                    }
                    else
                    {
                        // p.chan picks the bit set of the clicked item's channel; down then up for
                        // the same ordering reason as the device case.
                        this.GoDownLockBits(p, "Lock", check, ref this.inputbits[p.chan]);
                        this.GoUpLockBits(p, "Lock", check, ref this.inputbits[p.chan]);
                        // Only the clicked channel's bit set is sent.
                        DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.INPUTBITS, p.chan, 0, ref this.inputbits[p.chan]);
                    }
                    break;
                case (CATEGORY.OUTPUT):
                    p2 = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
                    if (p2 == null)
                    {
                        // Output root: all six channels are stamped, and all six bit sets are
                        // written below.
                        this.GoDownOutputLockBits(p, "Lock", check);
                        for (int jj = 0; jj < 6; jj++)
                            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.OUTPUTBITS, jj, 0, ref this.outputbits[jj]);
                    }
                    else
                    {
                        // Same down, up, then single-channel write as the input branch, using
                        // outputbits[p.chan].
                        this.GoDownLockBits(p, "Lock", check, ref this.outputbits[p.chan]);
                        this.GoUpLockBits(p, "Lock", check, ref this.outputbits[p.chan]);
                        DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.OUTPUTBITS, p.chan, 0, ref this.outputbits[p.chan]);
                    }

                    break;
            }
        }

        /// <summary>
        /// Hide counterpart of Lock_Click, with the same order: down pass, up pass, then write to
        /// the device.
        /// </summary>
        private void Hide_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            LockHideParameterItem p = c.TemplatedParent as LockHideParameterItem;
            // As in Lock_Click, a null IsChecked counts as false.
            bool check = System.Convert.ToBoolean(c.IsChecked);
            LockHideParameterItem p2;
            switch (p.cat)
            {
                case (CATEGORY.DEVICE):
                    // The clicked item's own hide state is also stamped by GoDownHideBits just
                    // below, which starts at p.
                    if (p.objid == 0)
                    {
                        p.bhide = check;
                    }
                     else
                    {
                        // update hide bits
                        if (this.device.lockbits != null)
                            BIT.setonebit(ref this.device.hidebits, p.objid, check);
                    }
                    // Down before up so the hide roll-up reads the updated bits.
                    this.GoDownHideBits(p, "Hide", check, ref device);
                    this.GoUpHideBits(p, "Hide", check, ref device);
                    DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICEBITS, 0, 0, ref this.device);
                    break;
                case (CATEGORY.INPUT):
                    p2 = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
                    // A null parent again marks the input root, so both channels are stamped and
                    // written.
                    if (p2 == null)
                    {
                        this.GoDownInputHideBits(p, "Hide", check);
                        for (int jj = 0; jj < 2; jj++)
                            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.INPUTBITS, jj, 0, ref this.inputbits[jj]);
                    }
                    else
                    {
                        this.GoDownHideBits(p, "Hide", check, ref this.inputbits[p.chan]);
                        this.GoUpHideBits(p, "Hide", check, ref this.inputbits[p.chan]);
                        DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.INPUTBITS, p.chan, 0, ref this.inputbits[p.chan]);
                    }
                    break;
                case (CATEGORY.OUTPUT):
                    p2 = LogicalTreeHelper.GetParent(p) as LockHideParameterItem;
                    // Output root: all six channels are stamped and written.
                    if (p2 == null)
                    {
                        this.GoDownOutputHideBits(p, "Hide", check);
                        for (int jj = 0; jj < 6; jj++)
                            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.OUTPUTBITS, jj, 0, ref this.outputbits[jj]);
                    }
                    else
                    {
                        this.GoDownHideBits(p, "Hide", check, ref this.outputbits[p.chan]);
                        this.GoUpHideBits(p, "Hide", check, ref this.outputbits[p.chan]);
                        DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.OUTPUTBITS, p.chan, 0, ref this.outputbits[p.chan]);
                    }

                    break;
            }
        }

        private void LockHideParameterItemlist_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            object item =  e.NewValue;

        }

        /// <summary>
        /// Sets a Lock checkbox when it loads, covering checkboxes that did not exist when SetItem
        /// or a GoDown/GoUp pass last ran. Groups show their stored tri-state; leaves show their
        /// bit from the bit set that matches the item's category and channel.
        /// </summary>
        private void Lock_Loaded(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // As in the click handlers, TemplatedParent gives the tree item that owns this
            // checkbox.
            LockHideParameterItem p = c.TemplatedParent as LockHideParameterItem;

            switch (p.cat)
            {
                case (CATEGORY.DEVICE):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.block;
                        return;
                    }
                    // If the bit array is still null, the checkbox keeps its default state until
                    // the next refresh.
                    if (this.device.lockbits != null)
                        c.IsChecked = BIT.getonebit(ref this.device.lockbits, p.objid);
                    break;
                case (CATEGORY.INPUT):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.block;
                        return;
                    }
                    
                    // p.chan indexes inputbits, so input items must carry a channel of 0 or 1.
                    if (this.inputbits[p.chan].lockbits != null)
                        c.IsChecked = BIT.getonebit(ref this.inputbits[p.chan].lockbits, p.objid);

                    break;
                case (CATEGORY.OUTPUT):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.block;
                        return;
                    }
                    // p.chan indexes outputbits, so output items must carry a channel from 0 to 5.
                    if (this.outputbits[p.chan].lockbits != null)
                        c.IsChecked = BIT.getonebit(ref this.outputbits[p.chan].lockbits, p.objid);
                    break;
            }

        }

        /// <summary>
        /// Hide counterpart of Lock_Loaded: groups show bhide, and leaves show their bit in the
        /// matching hidebits array.
        /// </summary>
        private void Hide_Loaded(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            LockHideParameterItem p = c.TemplatedParent as LockHideParameterItem;

            switch (p.cat)
            {
                case (CATEGORY.DEVICE):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.bhide;
                        return;
                    }
                    // A null hidebits leaves the checkbox in its default state.
                    if (this.device.hidebits != null)
                        c.IsChecked = BIT.getonebit(ref this.device.hidebits, p.objid);
                    break;
                case (CATEGORY.INPUT):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.bhide;
                        return;
                    }
                    // Picks the input channel's hide bits through p.chan, as Lock_Loaded does for
                    // lock bits.
                    if (this.inputbits[p.chan].hidebits != null)
                        c.IsChecked = BIT.getonebit(ref this.inputbits[p.chan].hidebits, p.objid);

                    break;
                case (CATEGORY.OUTPUT):
                    if (p.objid == 0)
                    {
                        c.IsChecked = p.bhide;
                        return;
                    }
                    if (this.outputbits[p.chan].hidebits != null)
                        c.IsChecked = BIT.getonebit(ref this.outputbits[p.chan].hidebits, p.objid);

                    break;
            }
        }

    }
}
