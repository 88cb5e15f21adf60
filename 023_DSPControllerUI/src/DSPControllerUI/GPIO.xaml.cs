/*
 * Mirrors a device's GPIO setup between WPF child controls and a native command interface. A
 * port-configuration control sets each of three ports to input or output. That choice enables or
 * clears the two input rows and two output rows each port owns and shows or hides its test toggle.
 * Edits in the input, output, receive-job and transmit-job controls are converted into the shared
 * data_ record and sent through fnPtrCommand. Update fills the controls back from a device record
 * with enable_events cleared, so filling does not echo edits back. No command is sent until
 * globaldevicedata has a nonzero hdev.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using WpfApplication2;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for GPIO.xaml
    /// </summary>
    public partial class GPIO : UserControl
    {
        /// <summary>
        /// Device whose hdev handle addresses every command. It must be set before Loaded, because
        /// UserControl_Loaded is the only place that hands it on to the child controls.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Gate checked by every DataChanged handler. It is cleared while this control writes into
        /// its children, so those writes are not treated as user edits and sent to the device.
        /// </summary>
        private bool enable_events;

        public GPIO()
        {
            // Events stay off during construction, so any DataChanged raised while the children
            // are wired below is ignored.
            enable_events = false;
            InitializeComponent();
            // Every array in data_ is allocated here, before any fnPtrCommand call passes data_ by
            // ref. That is six input and six output entries (two per port) and ten receive and ten
            // transmit jobs, each with an eight-entry channel bitfield that ConvertToMJob writes
            // into.
            data_.gpi = new MGPI_CFG[6];
            for (var k = 0; k < data_.gpi.Length; k++ )
                data_.gpi[k].job.prm.channelMaskAsBitfield = new bool[8];

            data_.gpo = new MGPO_CFG[6];
            for (var k = 0; k < data_.gpo.Length; k++)
                data_.gpo[k].job.prm.channelMaskAsBitfield = new bool[8];

            data_.rxjob = new MJOB_CFG_RX[10];
            for (var k = 0; k < data_.rxjob.Length; k++)
                data_.rxjob[k].job.prm.channelMaskAsBitfield = new bool[8];

            data_.txjob = new MJOB_CFG_TX[10];
            for (var k = 0; k < data_.txjob.Length; k++)
                data_.txjob[k].job.prm.channelMaskAsBitfield = new bool[8];

            // The port-state arrays are read and written one bit per port through BIT, with port i
            // at bit i. cfg holds one mode byte per port, three ports in all.
            data_.gpioconfig = new MGPIO_CONFIG();
            data_.gpioconfig.gpi = new byte[1];
            data_.gpioconfig.gpo = new byte[1];
            data_.gpioconfig.cfg = new byte[3];
            data_.gpioconfig.voltage = new float[3];

            // config_ gets the same layout; the test-button handlers replace it with
            // data_.gpioconfig before each send.
            config_.gpi = new byte[1];
            config_.gpo = new byte[1];
            config_.cfg = new byte[3];
            config_.voltage = new float[3];

            // Index i of testbuttons matches port i in UpdateTestButtons and in the bit loops of
            // the test handlers.
            testbuttons[0] = testbuttonctrl1;
            testbuttons[1] = testbuttonctrl2;
            testbuttons[2] = testbuttonctrl3;
            rxjobs.DataChanged += rxjob_handler;
            txjobs.DataChanged += txjob_handler;
            gpi.DataChanged += gpi_handler;
            gpo.DataChanged += gpo_handler;
            portconfig.DataChanged += portconfig_handler;
            gpi.setPortConfig(portconfig);
            rxjobs.setPortConfig(portconfig);
            gpo.setPortConfig(portconfig);
            txjobs.setPortConfig(portconfig);
            enable_events = true;
        }

        /// <summary>
        /// Passes globaldevicedata down to the four child controls once loading completes; a later
        /// change of the field is not passed on from here.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            gpi.globaldevicedata = globaldevicedata;
            gpo.globaldevicedata = globaldevicedata;
            rxjobs.globaldevicedata = globaldevicedata;
            txjobs.globaldevicedata = globaldevicedata;
        }

        /// <summary>
        /// Copies one UI job parameter set into the native record. Enum states are narrowed to
        /// short, bit groups are copied field by field, and the channel mask becomes booleans taken
        /// from each entry's BinaryFlag. The loop is bounded by jobprm.channelMask.Count, so that
        /// count must not exceed the eight bitfield entries allocated in the constructor.
        /// </summary>
        static void ConvertToMJob(ref MJOB_PRM mjobprm, JOB_PRM jobprm)
        {
            mjobprm.alarmState = (short)jobprm.alarmState;
            mjobprm.muteState = (short)jobprm.muteState;
            mjobprm.powerState = (short)jobprm.powerState;
            mjobprm.failoverState = (short)jobprm.failoverState;
            mjobprm.selectedPreset = (short)jobprm.selectedPreset;
            mjobprm.gpobits.clr = jobprm.gpobits.clr;
            mjobprm.gpobits.set = jobprm.gpobits.set;
            mjobprm.gpiobits.mask = jobprm.gpiobits.mask;
            mjobprm.gpiobits.inv = jobprm.gpiobits.inv;
            mjobprm.stflagbits.devflags = jobprm.stflagbits.devflags;
            mjobprm.stflagbits.devinv = jobprm.stflagbits.devinv;
            mjobprm.stflagbits.srcflags = jobprm.stflagbits.srcflags;
            mjobprm.stflagbits.srcinv = jobprm.stflagbits.srcinv;
            mjobprm.stflagbits.srcmask = jobprm.stflagbits.srcmask;
            mjobprm.stflagbits.chnflags = jobprm.stflagbits.chnflags;
            mjobprm.stflagbits.chninv = jobprm.stflagbits.chninv;
            mjobprm.stflagbits.chnmask = jobprm.stflagbits.chnmask;
            for (var i = 0; i < jobprm.channelMask.Count; i++)
                mjobprm.channelMaskAsBitfield[i] = jobprm.channelMask[i].BinaryFlag;
        }

        /// <summary>
        /// Reverse of ConvertToMJob: casts the short states back to their enums, builds fresh
        /// GPOBITS, GPIOBITS and STFLAGBITS values from the native fields and assigns each one
        /// whole, so nothing of the old bit groups survives. It then copies the bitfield into each
        /// channelMask entry, bounded by channelMask.Count just like ConvertToMJob.
        /// </summary>
        static JOB_PRM ConvertToJob(JOB_PRM jobprm, MJOB_PRM mjobprm)
        {
            jobprm.alarmState = (ALARM_SWTICH_STATE)mjobprm.alarmState;
            jobprm.muteState = (GENERIC_SWITCH_STATE)mjobprm.muteState;
            jobprm.powerState = (GENERIC_SWITCH_STATE)mjobprm.powerState;
            jobprm.failoverState = (FAILOVER_SWTICH_STATE)mjobprm.failoverState;
            jobprm.selectedPreset = (PRESET_SLOT)mjobprm.selectedPreset;
            GPOBITS temp1 = new GPOBITS();
            temp1.clr = mjobprm.gpobits.clr;
            temp1.set = mjobprm.gpobits.set;
            jobprm.gpobits = temp1;
            GPIOBITS temp2 = new GPIOBITS();
            temp2.mask = mjobprm.gpiobits.mask;
            temp2.inv = mjobprm.gpiobits.inv;
            jobprm.gpiobits = temp2;
            STFLAGBITS temp3 = new STFLAGBITS();
            temp3.devflags = mjobprm.stflagbits.devflags;
            temp3.devinv = mjobprm.stflagbits.devinv;
            temp3.srcflags = mjobprm.stflagbits.srcflags;
            temp3.srcinv = mjobprm.stflagbits.srcinv;
            temp3.srcmask = mjobprm.stflagbits.srcmask;
            temp3.chnflags = mjobprm.stflagbits.chnflags;
            temp3.chninv = mjobprm.stflagbits.chninv;
            temp3.chnmask = mjobprm.stflagbits.chnmask;
            jobprm.stflagbits = temp3;
            for (var i = 0; i < jobprm.channelMask.Count; i++)
                jobprm.channelMask[i].BinaryFlag = mjobprm.channelMaskAsBitfield[i];
            return jobprm;
        }

        /// <summary>
        /// Runs when a port mode or state changes in portconfig, and rebuilds the mode bytes and
        /// dependent rows before sending.
        /// </summary>
        private void portconfig_handler(object sender, EventArgs e)
        {
            if (enable_events)
            {
                // Events are cleared while this handler rewrites port states and resets rows, so
                // nested DataChanged raises return at once. They are restored before sending.
                enable_events = false;
                List<AMP_GPIO_PORT> portdata = portconfig.GetData();
                for (var i = 0; i < portdata.Count; i++)
                {
                    // cfg has three entries, so portdata must not hold more than three ports.
                    data_.gpioconfig.cfg[i] = (byte)portdata[i].mode;
                    // A port shows On from its input bit when it is an input and from its output
                    // bit when it is an output; any other mode reads as off. E.g. port 1 switched
                    // to DigitalOut with bit 1 of gpo set shows On.
                    if (portdata[i].mode == AMP_GPIO_MODE.DigitalIn && BIT.getonebit(ref data_.gpioconfig.gpi, i))
                    {
                        portdata[i].On = true;
                    }
                    else if (portdata[i].mode == AMP_GPIO_MODE.DigitalOut && BIT.getonebit(ref data_.gpioconfig.gpo, i))
                    {
                        portdata[i].On = true;
                    }
                    else
                    {
                        portdata[i].On = false;
                    }
                }
                // Both updates read the mode bytes just written to cfg, so they must follow the
                // loop.
                UpdateTestButtons();
                UpdateGPIOConfigs();
                enable_events = true;

                // All three tables are sent, because a mode change can zero input or output rows
                // in data_ as well as change the port configuration.
                if (globaldevicedata != null && globaldevicedata.hdev != 0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIDATA, 0, 0, ref data_);
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPODATA, 0, 0, ref data_);
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIOCONFIG, 0, 0, ref data_);
                }
            }
        }

        /// <summary>
        /// Copies every input row from the gpi control into data_.gpi and sends only the input
        /// table.
        /// </summary>
        private void gpi_handler(object sender, EventArgs e)
        {
            if (enable_events)
            {
                List<GPI_CFG> gpidata = gpi.GetData();
                for (var i = 0; i < gpidata.Count; i++)
                {
                    // Rows are swapped in pairs between control order and device order: device
                    // entry 0 takes control row 1, entry 1 takes row 0, entry 3 takes row 2. The
                    // row count must be even for each partner to exist. Update applies the same
                    // swap, so positions survive a round trip.
                    int index = i;
                    if (i % 2 == 0)
                        index++;
                    else
                        index--;
                    data_.gpi[i].ms = gpidata[index].ms;
                    data_.gpi[i].job.fnct = (short)gpidata[index].job.fnct;
                    ConvertToMJob(ref data_.gpi[i].job.prm, gpidata[index].job.prm);
                }
                if (globaldevicedata != null && globaldevicedata.hdev != 0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIDATA, 0, 0, ref data_);
                }
            }
        }

        /// <summary>
        /// Same pairwise swap as gpi_handler, for the output rows. Output jobs also carry inverse
        /// and ms inside job, and only the output table is sent.
        /// </summary>
        private void gpo_handler(object sender, EventArgs e)
        {
            if (enable_events)
            {
                List<GPO_CFG> gpodata = gpo.GetData();
                for (var i = 0; i < gpodata.Count; i++)
                {
                    int index = i;
                    if (i % 2 == 0)
                        index++;
                    else
                        index--;
                    data_.gpo[i].job.fnct = (short)gpodata[index].job.fnct;
                    data_.gpo[i].job.inverse = gpodata[index].job.inverse;
                    data_.gpo[i].job.ms = gpodata[index].job.ms;
                    ConvertToMJob(ref data_.gpo[i].job.prm, gpodata[index].job.prm);
                }
                if (globaldevicedata != null && globaldevicedata.hdev != 0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPODATA, 0, 0, ref data_);
                }
            }
        }

        /// <summary>
        /// Receive jobs keep their row order with no pair swap; at most ten rows fit data_.rxjob.
        /// </summary>
        private void rxjob_handler(object sender, EventArgs e)
        {
            if (enable_events)
            {
                List<JOB_CFG_RX> rxjobdata = rxjobs.GetData();
                for (var i = 0; i < rxjobdata.Count; i++)
                {
                    data_.rxjob[i].id = rxjobdata[i].id;
                    data_.rxjob[i].job.fnct = (short)rxjobdata[i].job.fnct;
                    ConvertToMJob(ref data_.rxjob[i].job.prm, rxjobdata[i].job.prm);
                }
                if (globaldevicedata != null && globaldevicedata.hdev != 0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_RXJOBDATA, 0, 0, ref data_);
                }
            }
        }

        /// <summary>
        /// Transmit jobs likewise map row i to entry i, copying id, inverse, ms and function before
        /// the parameter set, then send only the transmit table.
        /// </summary>
        private void txjob_handler(object sender, EventArgs e)
        {
            if (enable_events)
            {
                List<JOB_CFG_TX> txjobdata = txjobs.GetData();
                for (var i = 0; i < txjobdata.Count; i++)
                {
                    data_.txjob[i].id = txjobdata[i].id;
                    data_.txjob[i].job.inverse = txjobdata[i].job.inverse;
                    data_.txjob[i].job.ms = txjobdata[i].job.ms;
                    data_.txjob[i].job.fnct = (short)txjobdata[i].job.fnct;
                    ConvertToMJob(ref data_.txjob[i].job.prm, txjobdata[i].job.prm);
                }
                if (globaldevicedata != null && globaldevicedata.hdev != 0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_TXJOBDATA, 0, 0, ref data_);
                }
            }
        }

        /// <summary>
        /// The device learns whether the panel is shown; only when it becomes visible is data_,
        /// which the call may fill through the ref, pushed into the controls. Like the other
        /// handlers, this checks globaldevicedata for null first.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            data_.visible = (bool)(e.NewValue);
            if (globaldevicedata != null && globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_DATA, 0, 0, ref data_);
            }
            // Update clears enable_events while it fills the controls, so DataChanged raised here
            // sends nothing back.
            if (data_.visible)
                Update(ref data_);
        }

        /// <summary>
        /// Applies the port modes in cfg to the paired rows, where port i owns rows 2i and 2i+1. An
        /// output port disables and clears its input rows, in both the control and data_, and
        /// enables its output rows. An input port does the mirror image, and other modes change
        /// nothing. E.g. port 1 as DigitalOut disables input rows 2 and 3 and enables output rows 2
        /// and 3.
        /// </summary>
        void UpdateGPIOConfigs()
        {
            List<GPI_CFG> gpidata = gpi.GetData();
            List<GPO_CFG> gpodata = gpo.GetData();

            for (var i = 0; i < data_.gpioconfig.cfg.Length; i++)
            {
                AMP_GPIO_MODE mode = (AMP_GPIO_MODE)(data_.gpioconfig.cfg[i]);
                if (mode == AMP_GPIO_MODE.DigitalOut)
                {
                    gpidata[2 * i].job.fnct = RX_JOB_FUNCTION.NOTHING;
                    gpidata[2 * i].ms = 0;
                    gpidata[2 * i + 1].job.fnct = RX_JOB_FUNCTION.NOTHING;
                    gpidata[2 * i].enabled = gpidata[2 * i + 1].enabled = false;
                    gpodata[2 * i].enabled = gpodata[2 * i + 1].enabled = true;
                    data_.gpi[2 * i].job.fnct = 0; data_.gpi[2 * i].ms = 0;
                    data_.gpi[2 * i + 1].job.fnct = 0; data_.gpi[2 * i + 1].ms = 0;
                }
                else if (mode == AMP_GPIO_MODE.DigitalIn)
                {
                    gpodata[2 * i].job.fnct = TX_JOB_FUNCTION.NOTHING;
                    gpodata[2 * i].job.inverse = false;
                    gpodata[2 * i].job.ms = 0;
                    gpodata[2 * i + 1].job.fnct = TX_JOB_FUNCTION.NOTHING;
                    gpodata[2 * i].enabled = gpodata[2 * i + 1].enabled = false;
                    gpidata[2 * i].enabled = gpidata[2 * i + 1].enabled = true;
                    data_.gpo[2 * i].job.fnct = 0; data_.gpo[2 * i].job.ms = 0;
                    data_.gpo[2 * i + 1].job.fnct = 0; data_.gpo[2 * i + 1].job.ms = 0;
                }
            }
        }

        /// <summary>
        /// Shows a test toggle only for output ports; Hidden, unlike Collapsed, keeps the button's
        /// layout space. Each toggle's check state follows its output bit even while hidden.
        /// </summary>
        void UpdateTestButtons()
        {
            for (var i = 0; i < data_.gpioconfig.cfg.Length; i++)
            {
                AMP_GPIO_MODE mode = (AMP_GPIO_MODE)(data_.gpioconfig.cfg[i]);
                if (mode == AMP_GPIO_MODE.DigitalOut)
                {
                    testbuttons[i].Visibility = Visibility.Visible;
                }
                else
                {
                    testbuttons[i].Visibility = Visibility.Hidden;
                }
                testbuttons[i].IsChecked = BIT.getonebit(ref data_.gpioconfig.gpo, i);
            }
        }

        /// <summary>
        /// Both declarations share one native entry and differ only in the record passed by ref:
        /// MGPIO_DATA here, MGPIO_CONFIG for the pin commands further down. Every call in this file
        /// passes 0 for c and idx.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MGPIO_DATA data);

        /// <summary>
        /// Fills all child controls from a device record. data_ is replaced first because
        /// UpdateTestButtons reads data_, not the parameter. With tgx set, the port grid and
        /// input/output panels are hidden and left unfilled, but the receive and transmit jobs are
        /// still loaded.
        /// </summary>
        public void Update(ref MGPIO_DATA data)
        {
            data_ = data;
            // Events stay off for the whole fill, so SetData calls on the children do not send the
            // values straight back.
            enable_events = false;
            if (data.tgx)
            {
                portiogrid.Visibility = gpi.Visibility = gpo.Visibility = Visibility.Hidden;
            }
            else
            {
                List<AMP_GPIO_PORT> portdata = portconfig.GetData();
                for (var i = 0; i < data.gpioconfig.cfg.Length; i++)
                {
                    // Port mode comes from cfg, and On comes from the matching input or output
                    // bit, mirroring portconfig_handler.
                    portdata[i].mode = (AMP_GPIO_MODE)data.gpioconfig.cfg[i];
                    if (portdata[i].mode == AMP_GPIO_MODE.DigitalOut)
                    {
                        portdata[i].On = BIT.getonebit(ref data.gpioconfig.gpo, i);
                    }
                    else if (portdata[i].mode == AMP_GPIO_MODE.DigitalIn)
                    {
                        portdata[i].On = BIT.getonebit(ref data.gpioconfig.gpi, i);
                    }
                    else
                    {
                        portdata[i].On = false;
                    }
                }
                portconfig.SetData(portdata);
                UpdateTestButtons();
                List<GPI_CFG> gpidata = gpi.GetData();
                for (var i = 0; i < data.gpi.Length; i++)
                {
                    // Row i belongs to port i/2, and rows of a non-input port are reset and
                    // disabled. Rows of an input port read the pair-swapped device entry, e.g. row
                    // 4 (port 2) reads data.gpi[5].
                    if (portdata[i / 2].mode == AMP_GPIO_MODE.DigitalIn)
                    {
                        gpidata[i].enabled = true;
                        int index = i;
                        if (i % 2 == 0)
                            index++;
                        else
                            index--;
                        gpidata[i].job.fnct = (RX_JOB_FUNCTION)data.gpi[index].job.fnct;
                        gpidata[i].ms = data.gpi[index].ms;
                        ConvertToJob(gpidata[i].job.prm, data.gpi[index].job.prm);
                    }
                    else
                    {
                        gpidata[i].job.fnct = RX_JOB_FUNCTION.NOTHING;
                        gpidata[i].ms = 0;
                        gpidata[i].enabled = false;
                    }
                }
                gpi.SetData(gpidata);
                List<GPO_CFG> gpodata = gpo.GetData();
                // This output loop is bounded by data.gpi.Length and relies on data.gpo having at
                // least as many entries; the constructor gives both six.
                for (var i = 0; i < data.gpi.Length; i++)
                {
                    if (portdata[i / 2].mode == AMP_GPIO_MODE.DigitalOut)
                    {
                        gpodata[i].enabled = true;
                        int index = i;
                        if (i % 2 == 0)
                            index++;
                        else
                            index--;
                        gpodata[i].job.fnct = (TX_JOB_FUNCTION)data.gpo[index].job.fnct;
                        gpodata[i].job.inverse = data.gpo[index].job.inverse;
                        gpodata[i].job.ms = data.gpo[index].job.ms;
                        ConvertToJob(gpodata[i].job.prm, data.gpo[index].job.prm);
                    }
                    else
                    {
                        gpodata[i].job.fnct = TX_JOB_FUNCTION.NOTHING;
                        gpodata[i].job.ms = 0;
                        gpodata[i].job.inverse = false;
                        gpodata[i].enabled = false;
                    }
                }
                gpo.SetData(gpodata);
            }
            // Receive and transmit jobs are filled in row order whatever tgx is.
            List<JOB_CFG_RX> rxjobdata = rxjobs.GetData();
            for (var i = 0; i < data.rxjob.Length; i++)
            {
                rxjobdata[i].id = data.rxjob[i].id;
                rxjobdata[i].job.fnct = (RX_JOB_FUNCTION)data.rxjob[i].job.fnct;
                ConvertToJob(rxjobdata[i].job.prm, data.rxjob[i].job.prm);
            }
            rxjobs.SetData(rxjobdata);
            List<JOB_CFG_TX> txjobdata = txjobs.GetData();
            for (var i = 0; i < data.txjob.Length; i++)
            {
                txjobdata[i].id = data.txjob[i].id;
                txjobdata[i].job.fnct = (TX_JOB_FUNCTION)data.txjob[i].job.fnct;
                txjobdata[i].job.ms = data.txjob[i].job.ms;
                txjobdata[i].job.inverse = data.txjob[i].job.inverse;
                ConvertToJob(txjobdata[i].job.prm, data.txjob[i].job.prm);
            }
            txjobs.SetData(txjobdata);
            // Re-enabled last, so only later user edits reach the handlers.
            enable_events = true;
        }

        /// <summary>
        /// Working copy of the device's GPIO state shared by every handler. Each handler overwrites
        /// its table and passes the whole record with the command for that table.
        /// </summary>
        MGPIO_DATA data_ = new MGPIO_DATA();
        /// <summary>
        /// Scratch record for pin commands, reassigned from data_.gpioconfig before each send.
        /// </summary>
        MGPIO_CONFIG config_ = new MGPIO_CONFIG();
        /// <summary>
        /// One toggle per port, filled in the constructor from the XAML controls.
        /// </summary>
        public ToggleButton[] testbuttons = new ToggleButton[3];

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MGPIO_CONFIG data);

        /// <summary>
        /// Each of bits 0 to 2 is read from data_.gpioconfig.gpo and written inverted into
        /// config_.gpo, so all three output bits are flipped in the record sent as GPIO_GPIOPINS.
        /// </summary>
        private void TestButton_MouseDown(object sender, MouseButtonEventArgs e)
        {
            config_ = data_.gpioconfig;
            for (var i = 0; i < 3; i++)
                BIT.setonebit(ref config_.gpo, i, !BIT.getonebit(ref data_.gpioconfig.gpo, i));
            if (globaldevicedata != null && globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIOPINS, 0, 0, ref config_);
            }
        }

        /// <summary>
        /// Applies the same three-bit inversion on release and sends GPIO_GPIOPINS again.
        /// </summary>
        private void TestButton_MouseUp(object sender, MouseButtonEventArgs e)
        {
            config_ = data_.gpioconfig;
            for (var i = 0; i < 3; i++)
                BIT.setonebit(ref config_.gpo, i, !BIT.getonebit(ref data_.gpioconfig.gpo, i));
            if (globaldevicedata != null && globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIOPINS, 0, 0, ref config_);
            }
        }

        /// <summary>
        /// Sets the output bit of the toggle's port to its check state and sends the pins. The port
        /// index is parsed from the button's Tag, so a Tag of "2" sets bit 2, and a Tag that is not
        /// an integer makes int.Parse throw. A null IsChecked counts as off.
        /// </summary>
        private void testbuttonctrl_Click(object sender, RoutedEventArgs e)
        {
            config_ = data_.gpioconfig;
            ToggleButton btnctrl = sender as ToggleButton;
            int id = int.Parse(btnctrl.Tag.ToString());
            BIT.setonebit(ref config_.gpo, id, btnctrl.IsChecked == true);
            if (globaldevicedata != null && globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.GPIO_GPIOPINS, 0, 0, ref config_);
            }
        }

        /// <summary>
        /// Marking the preview event handled stops the mouse wheel from scrolling this viewer.
        /// </summary>
        private void ScrollViewer_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            e.Handled = true;
        }
    }

    /// <summary>
    /// Button that exposes press and release as plain events, raised after the base Button handling
    /// has run. With no subscribers, the null checks skip raising.
    /// </summary>
    public class TestButton : Button
    {
        public event MouseButtonEventHandler MouseButtonDown;
        public event MouseButtonEventHandler MouseButtonUp;

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            if (MouseButtonDown != null)
                MouseButtonDown(this, e);
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);
            if (MouseButtonUp != null)
                MouseButtonUp(this, e);
        }
    }
}
