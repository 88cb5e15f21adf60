/*
 * Presents and edits the input-source routing of a connected device: an 8×8 grid of toggle buttons
 * assigns inputs to output channels, with per-input label, trim, pilot and interface checks, and
 * per-channel failover timing and mode. The shared state is globaldevicedata.inputsource_data. The
 * owner pushes fresh data through Update and UpdateVU, which redraw the grid, LEDs and meters.
 * Each click or edit handler changes that structure and sends it to the native library through
 * fnPtrCommand with a command code and an index. Input bits are numbered 0–7 analog, 8–11 AES and
 * 12–19 OMNEO, and inputselection decides which 8 or 4 of them the rows show. The enable_events
 * flag makes Update skip pushes while a handler is sending, and setNrOfChannels needs
 * globaldevicedata filled before it hides controls beyond nrofchannels.
 */
using IRIS;
using QuasaRel;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Globalization;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    public partial class InputRoutingWindow : UserControl
    {
        #region Import External Methods
        /// <summary>
        /// Native entry point through which changes made here reach the device: h is the device
        /// handle, cmd names the data set concerned, c carries the channel or input index, and the
        /// whole structure is passed by reference; each call site here passes 0 for idx.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MINPUTSOURCE_DATA data);
        #endregion
        #region Fields
        /// <summary>
        /// Routing grid indexed [row, channel column]: Update sets bitarray[bi, c] from bit
        /// startinp+bi of channel c's mask, so the first index is the row within the selected input
        /// family and the second the output channel.
        /// </summary>
        ToggleButton[,] bitarray = new ToggleButton[8, 8];
        Label[] channellabel = new Label[8];
        /// <summary>
        /// Second set of channel labels; on tgx devices setNrOfChannels gives it the same text as
        /// channellabel but then hides every entry, channel 0 included.
        /// </summary>
        Label[] channellabel_ = new Label[8];
        /// <summary>
        /// Per-channel LEDs for primary and failover state; Update paints them dark grey, red,
        /// green or yellow from the device data.
        /// </summary>
        Rectangle[] primarystate = new Rectangle[8];
        Rectangle[] failoverstate = new Rectangle[8];
        /// <summary>
        /// Per-channel failover and fallback time boxes; their handlers write one value to every
        /// channel, not only to the box's own.
        /// </summary>
        UpDownControl[] failovertime = new UpDownControl[8];
        UpDownControl[] fallbacktime = new UpDownControl[8];
        /// <summary>
        /// Source rows are indexed by row on screen (0 to 7), not by global input bit;
        /// inputsourceindex and Update's startinp turn a row into a bit.
        /// </summary>
        Label[] source = new Label[8];
        TextBox[] sourcelabel = new TextBox[8];
        Rectangle[] sourcevu = new Rectangle[8];
        Rectangle[] sourcevubkg = new Rectangle[8];
        UpDownControl[] sourcetrim = new UpDownControl[8];
        /// <summary>
        /// Pilot and interface check boxes and their LEDs per source row; which of them are visible
        /// depends on the input family chosen in setADCControls, setAESControls and
        /// setOMNEOControls.
        /// </summary>
        CheckBox[] pilotcheck = new CheckBox[8];
        Rectangle[] pilotstate = new Rectangle[8];
        CheckBox[] interfacecheck = new CheckBox[8];
        Rectangle[] interfacestate = new Rectangle[8];
        UpDownControl[] pilotfreq = new UpDownControl[8];
        UpDownControl[] pilotthresh = new UpDownControl[8];
        /// <summary>
        /// AES lock LED and sample-rate text per row, drawn by UpdateVU in AES mode only.
        /// </summary>
        Rectangle[] aeslocked = new Rectangle[8];
        Label[] samplerate = new Label[8];
        /// <summary>
        /// Failover mode radio buttons per channel column; Update checks the one whose position 0
        /// to 3 matches failovermode for that channel.
        /// </summary>
        RadioButton[] fallback_auto = new RadioButton[8];
        RadioButton[] fallback_latch = new RadioButton[8];
        RadioButton[] fallback_failover = new RadioButton[8];
        RadioButton[] fallback_primary = new RadioButton[8];
        /// <summary>
        /// Pilot frequency entry range in Hz, used by the pilotfreq handlers for parsing, stepping
        /// and display.
        /// </summary>
        const int PILOT_LOWER_FREQ = 15000;
        const int PILOT_UPPER_FREQ = 23000;
        /// <summary>
        /// Device handle, channel count, tgx flag, labels and the shared input-source data.
        /// Handlers change inputsource_data in it and send it through fnPtrCommand, and Update
        /// stores incoming data back into it, so the owner has to fill it before setNrOfChannels
        /// runs or the control becomes visible.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Set to true by each click and value handler while it edits and sends data, and back to
        /// false at its end; Update returns at once while it is true, so a refresh cannot overwrite
        /// controls in the middle of a handler.
        /// </summary>
        bool enable_events;

        /// <summary>
        /// Order matters: source_Click casts the radio button's Tag integer to this enum, so 0 is
        /// analog, 1 AES and 2 OMNEO, and each value picks a window of input bits.
        /// </summary>
        enum INPUTSELECTION
        {
            ANALOG,
            AES,
            OMNEO
        }

        /// <summary>
        /// Starts as ANALOG, the enum's zero value, which matches the radio button checked in the
        /// constructor.
        /// </summary>
        INPUTSELECTION inputselection;

        /// <summary>
        /// primaryfailoverbtn_Click casts the radio Tag to this enum: 0 makes the grid show and
        /// edit primary masks, 1 failover masks.
        /// </summary>
        enum FAILOVERSELECTION
        {
            DEFAULT,
            FAILOVER
        }

        /// <summary>
        /// Which mask set the grid shows and edits; it starts as DEFAULT, the primary masks.
        /// </summary>
        FAILOVERSELECTION inputselectionprimaryfailover;

        #endregion

        #region Initialisation
        /// <summary>
        /// Gathers the XAML-named elements into 8-entry arrays so the rest of the class can loop by
        /// row or channel index instead of by name; every loop here assumes these 8 rows and 8
        /// columns.
        /// </summary>
        public InputRoutingWindow()
        {
            // Must run before the assignments below: the fields b00, source1 and the rest are null
            // until the XAML is loaded, so running it later would fill the arrays with nulls.
            InitializeComponent();

            // Create the toggle button array
            bitarray[0, 0] = b00;
            bitarray[0, 1] = b01;
            bitarray[0, 2] = b02;
            bitarray[0, 3] = b03;
            bitarray[0, 4] = b04;
            bitarray[0, 5] = b05;
            bitarray[0, 6] = b06;
            bitarray[0, 7] = b07;

            bitarray[1, 0] = b10;
            bitarray[1, 1] = b11;
            bitarray[1, 2] = b12;
            bitarray[1, 3] = b13;
            bitarray[1, 4] = b14;
            bitarray[1, 5] = b15;
            bitarray[1, 6] = b16;
            bitarray[1, 7] = b17;

            bitarray[2, 0] = b20;
            bitarray[2, 1] = b21;
            bitarray[2, 2] = b22;
            bitarray[2, 3] = b23;
            bitarray[2, 4] = b24;
            bitarray[2, 5] = b25;
            bitarray[2, 6] = b26;
            bitarray[2, 7] = b27;

            bitarray[3, 0] = b30;
            bitarray[3, 1] = b31;
            bitarray[3, 2] = b32;
            bitarray[3, 3] = b33;
            bitarray[3, 4] = b34;
            bitarray[3, 5] = b35;
            bitarray[3, 6] = b36;
            bitarray[3, 7] = b37;

            bitarray[4, 0] = b40;
            bitarray[4, 1] = b41;
            bitarray[4, 2] = b42;
            bitarray[4, 3] = b43;
            bitarray[4, 4] = b44;
            bitarray[4, 5] = b45;
            bitarray[4, 6] = b46;
            bitarray[4, 7] = b47;

            bitarray[5, 0] = b50;
            bitarray[5, 1] = b51;
            bitarray[5, 2] = b52;
            bitarray[5, 3] = b53;
            bitarray[5, 4] = b54;
            bitarray[5, 5] = b55;
            bitarray[5, 6] = b56;
            bitarray[5, 7] = b57;

            bitarray[6, 0] = b60;
            bitarray[6, 1] = b61;
            bitarray[6, 2] = b62;
            bitarray[6, 3] = b63;
            bitarray[6, 4] = b64;
            bitarray[6, 5] = b65;
            bitarray[6, 6] = b66;
            bitarray[6, 7] = b67;

            bitarray[7, 0] = b70;
            bitarray[7, 1] = b71;
            bitarray[7, 2] = b72;
            bitarray[7, 3] = b73;
            bitarray[7, 4] = b74;
            bitarray[7, 5] = b75;
            bitarray[7, 6] = b76;
            bitarray[7, 7] = b77;


            // Create the channel label array
            channellabel[0] = channellabel1;
            channellabel[1] = channellabel2;
            channellabel[2] = channellabel3;
            channellabel[3] = channellabel4;
            channellabel[4] = channellabel5;
            channellabel[5] = channellabel6;
            channellabel[6] = channellabel7;
            channellabel[7] = channellabel8;

            channellabel_[0] = channellabel_1;
            channellabel_[1] = channellabel_2;
            channellabel_[2] = channellabel_3;
            channellabel_[3] = channellabel_4;
            channellabel_[4] = channellabel_5;
            channellabel_[5] = channellabel_6;
            channellabel_[6] = channellabel_7;
            channellabel_[7] = channellabel_8;

            // Create the VU and LED arrays
            primarystate[0] = primarystate1;
            primarystate[1] = primarystate2;
            primarystate[2] = primarystate3;
            primarystate[3] = primarystate4;
            primarystate[4] = primarystate5;
            primarystate[5] = primarystate6;
            primarystate[6] = primarystate7;
            primarystate[7] = primarystate8;

            failoverstate[0] = failoverstate1;
            failoverstate[1] = failoverstate2;
            failoverstate[2] = failoverstate3;
            failoverstate[3] = failoverstate4;
            failoverstate[4] = failoverstate5;
            failoverstate[5] = failoverstate6;
            failoverstate[6] = failoverstate7;
            failoverstate[7] = failoverstate8;

            // Create the failover time and fallback time arrays
            failovertime[0] = failovertime1;
            failovertime[1] = failovertime2;
            failovertime[2] = failovertime3;
            failovertime[3] = failovertime4;
            failovertime[4] = failovertime5;
            failovertime[5] = failovertime6;
            failovertime[6] = failovertime7;
            failovertime[7] = failovertime8;

            fallbacktime[0] = fallbacktime1;
            fallbacktime[1] = fallbacktime2;
            fallbacktime[2] = fallbacktime3;
            fallbacktime[3] = fallbacktime4;
            fallbacktime[4] = fallbacktime5;
            fallbacktime[5] = fallbacktime6;
            fallbacktime[6] = fallbacktime7;
            fallbacktime[7] = fallbacktime8;

            // Create the failover mode arrays
            fallback_auto[0] = fallback_auto1;
            fallback_auto[1] = fallback_auto2;
            fallback_auto[2] = fallback_auto3;
            fallback_auto[3] = fallback_auto4;
            fallback_auto[4] = fallback_auto5;
            fallback_auto[5] = fallback_auto6;
            fallback_auto[6] = fallback_auto7;
            fallback_auto[7] = fallback_auto8;

            fallback_latch[0] = fallback_latch1;
            fallback_latch[1] = fallback_latch2;
            fallback_latch[2] = fallback_latch3;
            fallback_latch[3] = fallback_latch4;
            fallback_latch[4] = fallback_latch5;
            fallback_latch[5] = fallback_latch6;
            fallback_latch[6] = fallback_latch7;
            fallback_latch[7] = fallback_latch8;

            fallback_primary[0] = fallback_primary1;
            fallback_primary[1] = fallback_primary2;
            fallback_primary[2] = fallback_primary3;
            fallback_primary[3] = fallback_primary4;
            fallback_primary[4] = fallback_primary5;
            fallback_primary[5] = fallback_primary6;
            fallback_primary[6] = fallback_primary7;
            fallback_primary[7] = fallback_primary8;

            fallback_failover[0] = fallback_failover1;
            fallback_failover[1] = fallback_failover2;
            fallback_failover[2] = fallback_failover3;
            fallback_failover[3] = fallback_failover4;
            fallback_failover[4] = fallback_failover5;
            fallback_failover[5] = fallback_failover6;
            fallback_failover[6] = fallback_failover7;
            fallback_failover[7] = fallback_failover8;

            // Create the input source arrays
            source[0] = source1;
            source[1] = source2;
            source[2] = source3;
            source[3] = source4;
            source[4] = source5;
            source[5] = source6;
            source[6] = source7;
            source[7] = source8;

            sourcelabel[0] = sourcelabel1;
            sourcelabel[1] = sourcelabel2;
            sourcelabel[2] = sourcelabel3;
            sourcelabel[3] = sourcelabel4;
            sourcelabel[4] = sourcelabel5;
            sourcelabel[5] = sourcelabel6;
            sourcelabel[6] = sourcelabel7;
            sourcelabel[7] = sourcelabel8;

            // Create the VU and LED arrays
            sourcevu[0] = sourcevu1;
            sourcevu[1] = sourcevu2;
            sourcevu[2] = sourcevu3;
            sourcevu[3] = sourcevu4;
            sourcevu[4] = sourcevu5;
            sourcevu[5] = sourcevu6;
            sourcevu[6] = sourcevu7;
            sourcevu[7] = sourcevu8;

            // Create the VU and LED background arrays
            sourcevubkg[0] = sourcevubkg1;
            sourcevubkg[1] = sourcevubkg2;
            sourcevubkg[2] = sourcevubkg3;
            sourcevubkg[3] = sourcevubkg4;
            sourcevubkg[4] = sourcevubkg5;
            sourcevubkg[5] = sourcevubkg6;
            sourcevubkg[6] = sourcevubkg7;
            sourcevubkg[7] = sourcevubkg8;

            // Create the trim updowns
            sourcetrim[0] = sourcetrim1;
            sourcetrim[1] = sourcetrim2;
            sourcetrim[2] = sourcetrim3;
            sourcetrim[3] = sourcetrim4;
            sourcetrim[4] = sourcetrim5;
            sourcetrim[5] = sourcetrim6;
            sourcetrim[6] = sourcetrim7;
            sourcetrim[7] = sourcetrim8;

            // Create the pilot detect and interface arrays and updown
            pilotcheck[0] = pilotcheck1;
            pilotcheck[1] = pilotcheck2;
            pilotcheck[2] = pilotcheck3;
            pilotcheck[3] = pilotcheck4;
            pilotcheck[4] = pilotcheck5;
            pilotcheck[5] = pilotcheck6;
            pilotcheck[6] = pilotcheck7;
            pilotcheck[7] = pilotcheck8;

            pilotstate[0] = pilotstate1;
            pilotstate[1] = pilotstate2;
            pilotstate[2] = pilotstate3;
            pilotstate[3] = pilotstate4;
            pilotstate[4] = pilotstate5;
            pilotstate[5] = pilotstate6;
            pilotstate[6] = pilotstate7;
            pilotstate[7] = pilotstate8;

            interfacecheck[0] = interfacecheck1;
            interfacecheck[1] = interfacecheck2;
            interfacecheck[2] = interfacecheck3;
            interfacecheck[3] = interfacecheck4;
            interfacecheck[4] = interfacecheck5;
            interfacecheck[5] = interfacecheck6;
            interfacecheck[6] = interfacecheck7;
            interfacecheck[7] = interfacecheck8;

            interfacestate[0] = interfacestate1;
            interfacestate[1] = interfacestate2;
            interfacestate[2] = interfacestate3;
            interfacestate[3] = interfacestate4;
            interfacestate[4] = interfacestate5;
            interfacestate[5] = interfacestate6;
            interfacestate[6] = interfacestate7;
            interfacestate[7] = interfacestate8;

            pilotfreq[0] = pilotfreq1;
            pilotfreq[1] = pilotfreq2;
            pilotfreq[2] = pilotfreq3;
            pilotfreq[3] = pilotfreq4;
            pilotfreq[4] = pilotfreq5;
            pilotfreq[5] = pilotfreq6;
            pilotfreq[6] = pilotfreq7;
            pilotfreq[7] = pilotfreq8;

            pilotthresh[0] = pilotthresh1;
            pilotthresh[1] = pilotthresh2;
            pilotthresh[2] = pilotthresh3;
            pilotthresh[3] = pilotthresh4;
            pilotthresh[4] = pilotthresh5;
            pilotthresh[5] = pilotthresh6;
            pilotthresh[6] = pilotthresh7;
            pilotthresh[7] = pilotthresh8;

            aeslocked[0] = aeslocked1;
            aeslocked[1] = aeslocked2;
            aeslocked[2] = aeslocked3;
            aeslocked[3] = aeslocked4;
            aeslocked[4] = aeslocked5;
            aeslocked[5] = aeslocked6;
            aeslocked[6] = aeslocked7;
            aeslocked[7] = aeslocked8;

            samplerate[0] = samplerate1;
            samplerate[1] = samplerate2;
            samplerate[2] = samplerate3;
            samplerate[3] = samplerate4;
            samplerate[4] = samplerate5;
            samplerate[5] = samplerate6;
            samplerate[6] = samplerate7;
            samplerate[7] = samplerate8;

            // Puts the radio buttons in step with the field defaults ANALOG and DEFAULT; setting
            // IsChecked in code does not raise Click, so source_Click and primaryfailoverbtn_Click
            // do not run here.
            analogRBtn.IsChecked = true;
            primaryRBtn.IsChecked = true;
        }

        #endregion

        #region Events

        /// <summary>
        /// Runs when the control is shown or hidden: stores the new visibility in the shared data
        /// and sends the whole structure with CMD.INPUTSOURCE_DATA, then, when it became visible,
        /// redraws everything from the stored data.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            globaldevicedata.inputsource_data.visible = (bool)e.NewValue;
            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA, 0, 0, ref globaldevicedata.inputsource_data);

            if (globaldevicedata.inputsource_data.visible)
                Update(ref globaldevicedata.inputsource_data, false);
        }


        /// <summary>
        /// Applies the analog layout and does nothing in other modes. It runs after setAESControls,
        /// whose non-AES branch has just reset the pilot column headers, so the dBu threshold
        /// header set here is the one that stays.
        /// </summary>
        private void setADCControls()
        {
            if (inputselection == INPUTSELECTION.ANALOG)
            {
                pilotthreshlabel.Content = "THRESH (dBu)";

                // Rows from nrofchannels to 7 have no analog input: with 4 channels, rows 4 to 7
                // are hidden together with their grid cells in channel columns 0 to 3;
                // setNrOfChannels already hid columns 4 to 7.
                for (int i = globaldevicedata.nrofchannels; i < 8; i++)   // 8 = max number of channels available
                {
                    samplerate[i].Visibility = aeslocked[i].Visibility = source[i].Visibility = sourcelabel[i].Visibility = sourcevu[i].Visibility = sourcevubkg[i].Visibility = sourcetrim[i].Visibility = pilotcheck[i].Visibility = pilotstate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility =
                    bitarray[i, 0].Visibility = bitarray[i, 1].Visibility = bitarray[i, 2].Visibility = bitarray[i, 3].Visibility = Visibility.Hidden;
                }

                // AES lock, sample rate and interface check are shown by the AES and OMNEO layouts
                // only, so here they are hidden on all 8 rows, not just on unused ones.
                for (int i = 0; i < 8; i++)
                {
                    samplerate[i].Visibility = aeslocked[i].Visibility = interfacecheck[i].Visibility = interfacestate[i].Visibility = Visibility.Hidden;
                }

                interfacefaillabel.Visibility = Visibility.Hidden;
                pilotfaillabel.Visibility = Visibility.Visible;

                // Pilot check, pilot LED and both pilot boxes come back on the used rows, undoing
                // setAESControls which hides them on every row.
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Visible;
                }

                // On tgx devices the first 4 row labels take tgxchannelshortlabel;
                // setOMNEOControls replaces them with plain numbers, so they have to be written
                // again whenever analog is selected.
                if (globaldevicedata.tgx)
                {
                    for (int i = 0; i < 4; i++)  // 4 = maxiumum number of channels for TGX
                    {
                        source[i].Content = globaldevicedata.tgxchannelshortlabel[i];
                    }
                }
            }
        }

        /// <summary>
        /// Applies the AES layout, where the pilot frequency and threshold columns are reused as
        /// headers for lock state and sample rate. In any other mode its else branch puts the
        /// generic headers back, which is why it runs first of the three set*Controls calls: the
        /// analog and OMNEO versions then set their own threshold unit.
        /// </summary>
        private void setAESControls()
        {
            if (inputselection == INPUTSELECTION.AES)
            {
                pilotfreqlabel.Content = "LOCKED";
                pilotthreshlabel.Content = "AES3 SAMPLERATE";

                // Rows from nrofchannels to 7 lose their source controls, interface check and grid
                // cells in columns 0 to 3.
                for (int i = globaldevicedata.nrofchannels; i < 8; i++)   // 8 = max number of channels available
                {
                    source[i].Visibility = sourcelabel[i].Visibility = sourcevu[i].Visibility = sourcevubkg[i].Visibility = sourcetrim[i].Visibility =
                    interfacecheck[i].Visibility = interfacestate[i].Visibility = bitarray[i, 0].Visibility = bitarray[i, 1].Visibility = bitarray[i, 2].Visibility = bitarray[i, 3].Visibility = Visibility.Hidden;
                }

                // Lock LED, sample-rate text and interface check appear on rows 0 to
                // nrofchannels-1; UpdateVU fills the lock LED and rate text for rows 0 to 3 only.
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    samplerate[i].Visibility = aeslocked[i].Visibility = interfacecheck[i].Visibility = interfacestate[i].Visibility = Visibility.Visible;
                }

                interfacefaillabel.Visibility = Visibility.Visible;
                pilotfaillabel.Visibility = Visibility.Hidden;


                // Pilot controls are hidden on every row, and interfacefaillabel replaces
                // pilotfaillabel, so AES rows report failure through the interface check alone.
                for (int i = 0; i < 8; i++)   // 8 = max number of channels available
                {
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Hidden;
                }

                if (globaldevicedata.tgx)
                {
                    for (int i = 0; i < 4; i++)  // 4 = maxiumum number of channels for TGX
                    {
                        source[i].Content = globaldevicedata.tgxchannelshortlabel[i];
                    }
                }
            }
            else
            {
                // Restores the headers the AES layout renamed; setADCControls or setOMNEOControls,
                // called right after, then replaces the threshold header with its own unit.
                pilotfreqlabel.Content = "FREQ (Hz)";
                pilotthreshlabel.Content = "THRESH (dB)";
            }

        }

        /// <summary>
        /// Applies the OMNEO layout, which offers both pilot and interface checks on all 8 rows.
        /// Unlike the other two layouts it makes rows beyond nrofchannels visible again, undoing
        /// what setADCControls or setAESControls hid when the selection changes to OMNEO.
        /// </summary>
        private void setOMNEOControls()
        {
            if (inputselection == INPUTSELECTION.OMNEO)
            {
                pilotthreshlabel.Content = "THRESH (dBFS)";

                for (int i = globaldevicedata.nrofchannels; i < 8; i++)   // 8 = max number of channels available
                {
                    source[i].Visibility = sourcelabel[i].Visibility = sourcevu[i].Visibility = sourcevubkg[i].Visibility = sourcetrim[i].Visibility =
                    bitarray[i, 0].Visibility = bitarray[i, 1].Visibility = bitarray[i, 2].Visibility = bitarray[i, 3].Visibility = Visibility.Visible;
                    samplerate[i].Visibility = aeslocked[i].Visibility = Visibility.Hidden;
                }

                for (int i = 0; i < 8; i++)
                {
                    // Both failure checks and both pilot boxes are shown on all 8 rows, while the
                    // AES-only lock LED and rate text are hidden.
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = interfacecheck[i].Visibility = interfacestate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Visible;
                    samplerate[i].Visibility = aeslocked[i].Visibility = Visibility.Hidden;
                }

                interfacefaillabel.Visibility = Visibility.Visible;
                pilotfaillabel.Visibility = Visibility.Visible;

                if (globaldevicedata.tgx)
                {
                    for (int i = 0; i < 4; i++)  // 4 = maxiumum number of channels for TGX
                    {
                        // On tgx devices the OMNEO rows are labelled 1 to 4 instead of
                        // tgxchannelshortlabel; i + 1 turns the 0-based row index into that
                        // number.
                        source[i].Content = (i + 1).ToString();
                    }
                }
            }
        }

        /// <summary>
        /// True when the channel's primary mask has at least one of its 20 input bits set;
        /// findonebitset gives -1 when none is set, and Update shows that case as a dark-grey
        /// primary LED.
        /// </summary>
        private bool IsChannelPrimaryConfigured(ref MINPUTSOURCE_DATA inputsource_data, int c)
        {
            return BIT.findonebitset(ref inputsource_data.selection[c].primary, 0, 20) == -1 ? false : true;
        }

        /// <summary>
        /// Same test on the failover mask; a channel with no failover input gets a dark-grey
        /// failover LED in Update.
        /// </summary>
        private bool IsChannelFailoverConfigured(ref MINPUTSOURCE_DATA inputsource_data, int c)
        {
            return BIT.findonebitset(ref inputsource_data.selection[c].failover, 0, 20) == -1 ? false : true;
        }

        /// <summary>
        /// Walks the set bits of the channel's failover mask and returns true at the first input
        /// that is itself failing: interface check on with interfacefail set, or pilot check on
        /// with pilotdetect set, the same conditions that turn the row LEDs red in Update. Inputs
        /// with neither check enabled never count. Example: failover bits 3 and 9 with pilot check
        /// and detect on input 9 gives true on the second pass.
        /// </summary>
        private bool IsChannelFailoverAlsoFailing(ref MINPUTSOURCE_DATA inputsource_data, int c)
        {
            int i = 0;

            // findonebitset searches from i, so each pass finds the next set bit at or after i,
            // and -1 after the last one ends the loop.
            while ((i = BIT.findonebitset(ref inputsource_data.selection[c].failover, i, 20)) > -1)
            {
                if (BIT.getonebit(ref inputsource_data.interfacecheck, i) && BIT.getonebit(ref inputsource_data.interfacefail, i))
                    return true;

                if (BIT.getonebit(ref inputsource_data.pilotcheck, i) && BIT.getonebit(ref inputsource_data.pilotdetect, i))
                    return true;

                // Steps past the bit just checked; without it the next search would find the same
                // bit again and the loop would never end.
                i++;
            }

            return false;
        }

        private void setFailoverModeControls()
        {
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Adjusts the layout to globaldevicedata.nrofchannels and the tgx flag: hides the columns
        /// of channels that do not exist, sets channel labels or failover-mode visibility depending
        /// on tgx, and re-applies the input-family layout. It reads globaldevicedata, so it has to
        /// be called after that has been filled.
        /// </summary>
        public void setNrOfChannels()
        {
            // Every channel column from nrofchannels to 7 is hidden along with its labels, LEDs,
            // time boxes and mode buttons: with 2 channels, columns 2 to 7 go.
            for (int i = globaldevicedata.nrofchannels; i < 8; i++)
            {
                for (int j = 0; j < 8; j++)
                {
                    // bitarray[j, i] is row j of channel column i, so this inner loop hides a
                    // whole column.
                    bitarray[j, i].Visibility = Visibility.Hidden;
                }

                channellabel[i].Visibility = Visibility.Hidden;
                channellabel_[i].Visibility = Visibility.Hidden;

                primarystate[i].Visibility = Visibility.Hidden;
                failoverstate[i].Visibility = Visibility.Hidden;

                failovertime[i].Visibility = Visibility.Hidden;
                fallbacktime[i].Visibility = Visibility.Hidden;

                fallback_auto[i].Visibility = Visibility.Hidden;
                fallback_latch[i].Visibility = Visibility.Hidden;
                fallback_primary[i].Visibility = Visibility.Hidden;
                fallback_failover[i].Visibility = Visibility.Hidden;
            }

            if (globaldevicedata.tgx)
            {
                // main ADC input label names
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    channellabel[i].Content = globaldevicedata.tgxchannelshortlabel[i];
                    channellabel_[i].Content = globaldevicedata.tgxchannelshortlabel[i];
                }

                // hide failover mode and failovertime not used in TGXMX
                for (int i = 1; i < globaldevicedata.nrofchannels; i++)
                {
                    // The loop starts at 1, so channel 0 keeps its time boxes and mode buttons;
                    // because those handlers write the same value to every channel, that single
                    // set still drives all channels.
                    failovertime[i].Visibility = Visibility.Hidden;
                    fallbacktime[i].Visibility = Visibility.Hidden;

                    channellabel_[i].Visibility = Visibility.Hidden;

                    fallback_auto[i].Visibility = Visibility.Hidden;
                    fallback_latch[i].Visibility = Visibility.Hidden;
                    fallback_primary[i].Visibility = Visibility.Hidden;
                    fallback_failover[i].Visibility = Visibility.Hidden;
                }
                // With this, no entry of channellabel_ stays visible on tgx devices: entries past
                // nrofchannels were hidden above and entries 1 onward in the loop.
                channellabel_[0].Visibility = Visibility.Hidden;
            }
            else    // TGXSTD
            {
                // remove AES button from failover/primary selection in TGXSTD
                aesRBtn.Visibility = Visibility.Hidden;
                // Hidden still reserves layout space in WPF, so the button is also taken out of
                // sp's children to close the gap.
                sp.Children.Remove(aesRBtn);

                // show failover mode buttons in TGXSTD
                for (int i = 1; i < globaldevicedata.nrofchannels; i++)
                {
                    // fallback_auto is not in this loop, so for channels 1 and up it keeps the
                    // visibility the XAML gave it.
                    fallback_latch[i].Visibility = Visibility.Visible;
                    fallback_primary[i].Visibility = Visibility.Visible;
                    fallback_failover[i].Visibility = Visibility.Visible;
                }
            }

            // Only the call matching inputselection changes visibility, so calling all three keeps
            // the rows in step whichever family is selected.
            setAESControls();
            setADCControls();
            setOMNEOControls();
        }

        /// <summary>
        /// On tgx devices in analog mode, disables grid rows 1 and 3 in every channel column,
        /// marking them "x", when any channel uses input bits 8 or 9 (row 1) or 10 or 11 (row 3).
        /// In the failover view only primary masks are checked; in the primary view both masks are.
        /// In AES and OMNEO mode it re-enables all rows, and with tgx false nothing happens.
        /// </summary>
        private void Check4DisabledAnalogInputs(ref MINPUTSOURCE_DATA inputsource_data, int startinp, int end)
        {
            if (globaldevicedata.tgx)
            {
                if (inputselectionprimaryfailover == FAILOVERSELECTION.FAILOVER && inputselection == INPUTSELECTION.ANALOG)
                {
                    bool mic0ison = false;
                    // Stops at the first channel with bit 8 or 9 in its primary mask, so mic0ison
                    // ends true if any channel has one.
                    for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                    {
                        mic0ison = BIT.getonebit(ref inputsource_data.selection[c].primary, 8) || BIT.getonebit(ref inputsource_data.selection[c].primary, 9);
                        if (mic0ison)
                            break;
                    }

                    bool mic1ison = false;
                    for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                    {
                        mic1ison = BIT.getonebit(ref inputsource_data.selection[c].primary, 10) || BIT.getonebit(ref inputsource_data.selection[c].primary, 11);
                        if (mic1ison)
                            break;
                    }

                    // Rows 1 and 3 are analog bits 1 and 3 here since startinp is 0; a false flag
                    // sets IsEnabled true and empty content, which also lifts an earlier lock.
                    // Example: channel 2's primary has bit 10, so row 3 is disabled and shows "x"
                    // in every column.
                    for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                    {
                        bitarray[1, i].IsEnabled = !mic0ison;
                        bitarray[1, i].Content = mic0ison ? "x" : "";

                        bitarray[3, i].IsEnabled = !mic1ison;
                        bitarray[3, i].Content = mic1ison ? "x" : "";
                    }
                }
                else
                {
                    if (inputselectionprimaryfailover == FAILOVERSELECTION.DEFAULT && inputselection == INPUTSELECTION.ANALOG)
                    {
                        bool mic0ison = false;
                        for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                        {
                            // The |= with break gives the same any-channel test as above, widened
                            // to the failover masks: a channel with failover bit 9 set also
                            // disables row 1.
                            mic0ison |= BIT.getonebit(ref inputsource_data.selection[c].failover, 8) || BIT.getonebit(ref inputsource_data.selection[c].failover, 9) || BIT.getonebit(ref inputsource_data.selection[c].primary, 8) || BIT.getonebit(ref inputsource_data.selection[c].primary, 9);

                            if (mic0ison)
                                break;
                        }

                        bool mic1ison = false;
                        for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                        {
                            mic1ison |= BIT.getonebit(ref inputsource_data.selection[c].failover, 10) || BIT.getonebit(ref inputsource_data.selection[c].failover, 11) || BIT.getonebit(ref inputsource_data.selection[c].primary, 10) || BIT.getonebit(ref inputsource_data.selection[c].primary, 11);

                            if (mic1ison)
                                break;
                        }

                        for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                        {

                            bitarray[1, i].IsEnabled = !mic0ison;
                            bitarray[1, i].Content = mic0ison ? "x" : "";

                            bitarray[3, i].IsEnabled = !mic1ison;
                            bitarray[3, i].Content = mic1ison ? "x" : "";

                        }
                    }
                    else        // AES and OMNEO dos not need disabling on ADC inputs
                    {
                        // enable all previously disabled routing buttons
                        for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                        {
                            // end is 4 in AES and 8 in OMNEO mode, so AES resets rows 0 to 3 only;
                            // rows 1 and 3, the ones the analog lock touches, fall inside either
                            // range.
                            for (int j = 0; j < end; j++)
                            {
                                bitarray[j, i].IsEnabled = true;
                                bitarray[j, i].Content = "";
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Redraws the grid, LEDs, time boxes, mode buttons and source rows from inputsource_data,
        /// then stores it in globaldevicedata. Row c shows input bit startinp + c and end rows are
        /// drawn. Controls with keyboard focus are left alone so a value being typed is not
        /// overwritten by a data push. Fields passed to valuetostring and valuetostring2 are
        /// clamped, and for valuetostring rounded, in the passed data itself, since those helpers
        /// take them by ref.
        /// </summary>
        public void Update(ref MINPUTSOURCE_DATA inputsource_data, bool events = true)
        {
            // bail out if any event is pending notification
            if (enable_events)
                return;

            int startinp = 0;
            int end = 0;
            // Windows over the 20 input bits: analog rows 0–7 use bits 0–7, AES rows 0–3 bits
            // 8–11, OMNEO rows 0–7 bits 12–19; UpdateVU repeats this table and inputsourceindex
            // uses the same offsets, so they have to change together.
            switch (inputselection)
            {
                case INPUTSELECTION.ANALOG:
                    startinp = 0;
                    end = 8;
                    break;
                case INPUTSELECTION.AES:
                    end = 4;
                    startinp = 8;
                    break;
                case INPUTSELECTION.OMNEO:
                    end = 8;
                    startinp = 12;
                    break;
            }

            // first update the routing combos
            for (int c = 0; c < globaldevicedata.nrofchannels; c++)
            {
                byte[] onmask;
                int bi, row;

                if (inputselectionprimaryfailover == FAILOVERSELECTION.DEFAULT) // just use the same tables for both
                {
                    onmask = inputsource_data.selection[c].primary;
                }
                else
                {
                    onmask = inputsource_data.selection[c].failover;
                }


                // bi is the grid row and row the input bit: in OMNEO mode bi 0 reads bit 12 and bi
                // 7 reads bit 19.
                for (bi = 0, row = startinp; bi < end; bi++, row++)
                {
                    bitarray[bi, c].IsChecked = BIT.getonebit(ref onmask, row);
                }

                // set up the LEDs
                bool primarypresent = IsChannelPrimaryConfigured(ref inputsource_data, c);
                // Primary LED: dark grey when the device is offline or the channel has no primary
                // input, red when the channel's failoverstate bit is set, green otherwise.
                if (!inputsource_data.online || !primarypresent)
                {
                    primarystate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else
                {
                    if (BIT.getonebit(ref inputsource_data.failoverstate, c))
                        primarystate[c].Fill = new SolidColorBrush(Colors.Red);
                    else
                        primarystate[c].Fill = new SolidColorBrush(Colors.Green);
                }


                bool secondarypresent = IsChannelFailoverConfigured(ref inputsource_data, c);

                // Failover LED: dark grey when offline or no failover input is set, red when one
                // of the failover inputs is itself failing, yellow otherwise.
                if (!inputsource_data.online || !secondarypresent)
                {
                    failoverstate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else
                {
                    failoverstate[c].Fill = new SolidColorBrush(IsChannelFailoverAlsoFailing(ref inputsource_data, c) ? Colors.Red : Colors.Yellow);
                }

                // Shown with valuetostring's -60 to 100 clamp and whole-second rounding; focused
                // boxes are skipped so an edit in progress survives. Example: a stored 2.4 shows
                // as "2 s" and the stored value becomes 2.
                if (!failovertime[c].IsFocused)
                    failovertime[c].Text = valuetostring(ref inputsource_data.failovertime[c], "s", -60f, 100f);

                if (!fallbacktime[c].IsFocused)
                    fallbacktime[c].Text = valuetostring(ref inputsource_data.fallbacktime[c], "s", -60f, 100f);

                // failovermode 0 to 3 checks auto, latch, primary or failover; any other value
                // leaves all four unchecked.
                fallback_auto[c].IsChecked = inputsource_data.failovermode[c] == 0 ? true : false;
                fallback_latch[c].IsChecked = inputsource_data.failovermode[c] == 1 ? true : false;
                fallback_primary[c].IsChecked = inputsource_data.failovermode[c] == 2 ? true : false;
                fallback_failover[c].IsChecked = inputsource_data.failovermode[c] == 3 ? true : false;
            }   // for

            // Runs after the grid has its IsChecked values, so the enable state and "x" marks it
            // sets come last.
            Check4DisabledAnalogInputs(ref inputsource_data, startinp, end);

            // then the input sources
            for (int c = 0, i = startinp; c < end; c++, i++)
            {

                // c is the row on screen and i the input bit it shows, e.g. AES row 2 reads
                // source_label[10]. Each value is built as display text first and written only
                // when the box is unfocused and the text differs.
                string dummy = inputsource_data.source_label[i].str;
                if (!sourcelabel[c].IsFocused && sourcelabel[c].Text != dummy)
                {
                    sourcelabel[c].Text = inputsource_data.source_label[i].str;
                    // Caret back to 0 so a long label is shown from its start.
                    sourcelabel[c].CaretIndex = 0;
                }

                // Trim and threshold are shown with one decimal and a wide -1000 to 1000 clamp;
                // the edit handlers limit entry to narrower ranges.
                dummy = valuetostring2(ref inputsource_data.source_trim[i], "dB", -1000f, 1000f);
                if (!sourcetrim[c].IsFocused && sourcetrim[c].Text != dummy)
                {
                    sourcetrim[c].Text = dummy;
                }

                // Frequency is shown in whole hertz, clamped to 0 to 100000.
                dummy = valuetostring(ref inputsource_data.pilotfreq[i], "Hz", 0f, 100000f);
                if (!pilotfreq[c].IsFocused && pilotfreq[c].Text != dummy)
                {
                    pilotfreq[c].Text = dummy;
                }

                dummy = valuetostring2(ref inputsource_data.pilotthresh[i], "dB", -1000f, 1000f);
                if (!pilotthresh[c].IsFocused && pilotthresh[c].Text != dummy)
                {
                    pilotthresh[c].Text = dummy;
                }

                // and all the individual checkboxes and their associated states
                if (!pilotcheck[c].IsFocused)
                    pilotcheck[c].IsChecked = BIT.getonebit(ref inputsource_data.pilotcheck, i);

                if (!interfacecheck[c].IsFocused)
                    interfacecheck[c].IsChecked = BIT.getonebit(ref inputsource_data.interfacecheck, i);


                // Pilot LED: dark grey when offline or the pilot check is off, red when
                // pilotdetect is set, green otherwise; the interface LED below follows the same
                // rule with interfacefail.
                if (!inputsource_data.online || !BIT.getonebit(ref inputsource_data.pilotcheck, i))
                {
                    pilotstate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else
                {
                    if (BIT.getonebit(ref inputsource_data.pilotdetect, i))
                        pilotstate[c].Fill = new SolidColorBrush(Colors.Red);
                    else
                        pilotstate[c].Fill = new SolidColorBrush(Colors.Green);
                }

                if (!inputsource_data.online || !BIT.getonebit(ref inputsource_data.interfacecheck, i))
                {
                    interfacestate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else
                {
                    if (BIT.getonebit(ref inputsource_data.interfacefail, i))
                        interfacestate[c].Fill = new SolidColorBrush(Colors.Red);
                    else
                        interfacestate[c].Fill = new SolidColorBrush(Colors.Green);
                }

                // Stores the drawn data in globaldevicedata, where the handlers read and change
                // it; being inside the loop, it repeats for every source row with the same value.
                globaldevicedata.inputsource_data = inputsource_data;
            }   // for
        }


        /// <summary>
        /// Redraws the level bars of the visible source rows and, in AES mode, the lock LED and
        /// sample-rate text, then stores the VU data in globaldevicedata. It uses the same
        /// row-to-bit windows as Update but does not check enable_events.
        /// </summary>
        public void UpdateVU(ref MINPUTSOURCE_DATA_VU inputsource_data_vu)
        {
            int startinp = 0;
            int end = 0;
            switch (inputselection)
            {
                case INPUTSELECTION.ANALOG:
                    startinp = 0;
                    end = 8;
                    break;
                case INPUTSELECTION.AES:
                    end = 4;
                    startinp = 8;
                    break;
                case INPUTSELECTION.OMNEO:
                    end = 8;
                    startinp = 12;
                    break;
            }

            for (int c = 0, i = startinp; c < end; c++, i++)
            {
                // VU level - set the width.
                Thickness margin = sourcevu[c].Margin;

                // Analog levels are lowered by 24 before mapping; the vu entry is changed in
                // place, so the caller's data sees the lowered value too.
                if (inputselection == INPUTSELECTION.ANALOG)
                    inputsource_data_vu.vu[i] -= 24f;


                // x becomes the bar's right margin: a level of +6 gives 0, -24 gives 30, and -51
                // gives 57.
                double x = 6 - inputsource_data_vu.vu[i];      // -48 to +12 mapped to 0-60

                // Levels below -51 would give more than 57, so the margin is held at 57 and the
                // bar drawn transparent, showing no bar at all.
                if (x > 57)
                {
                    x = 57;
                    sourcevu[c].Fill = new SolidColorBrush(Colors.Transparent);
                }
                else
                    sourcevu[c].Fill = new SolidColorBrush(Colors.LightGreen);

                margin.Right = x;
                sourcevu[c].Margin = margin;

                if (inputselection == INPUTSELECTION.AES)
                {
                    string dummy = "-";
                    // Lock state and rate come from globaldevicedata.inputsource_data as last
                    // stored by Update, indexed by row c; a locked row shows e.g. "48000 Hz" with
                    // no decimals, an unlocked one "-".
                    if (BIT.getonebit(ref globaldevicedata.inputsource_data.aeslocked, c))
                    {
                        dummy = globaldevicedata.inputsource_data.samplerate[c].ToString("F00", CultureInfo.InvariantCulture) + " Hz";
                        aeslocked[c].Fill = new SolidColorBrush(Colors.Green);
                    }
                    else
                        aeslocked[c].Fill = new SolidColorBrush(Colors.DarkGray);

                    samplerate[c].Content = dummy;
                }

                // Keeps the latest VU data, including the analog offset applied above, in
                // globaldevicedata.
                globaldevicedata.inputsource_data_vu = inputsource_data_vu;
            } // for
        }

        #endregion

        #region Event processing
        /// <summary>
        /// Commits a typed source label on Return or Tab and reverts it on Escape; other keys
        /// return early and reach the text box as usual. Each box's Tag is its row, mapped to a
        /// global input by inputsourceindex, so in OMNEO mode row 0 writes source_label[12].
        /// </summary>
        private void sourcelabel_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            int inputsourceindex_;
            int i = int.Parse((sender as TextBox).Tag.ToString());
            inputsourceindex_ = inputsourceindex(i);

            TextBox tb = sender as TextBox;

            if (e.Key == System.Windows.Input.Key.Return || e.Key == System.Windows.Input.Key.Tab)
            {
                // Marked handled so the key neither enters the box nor, for Tab, moves focus;
                // focus is moved to LayoutRoot below instead, which fires sourcelabel_LostFocus.
                e.Handled = true;

                globaldevicedata.inputsource_data.source_label[inputsourceindex_].str = tb.Text;
                // The global input index goes in c with the source-label command, and the whole
                // structure with the new text is passed.
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCELABEL, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else if (e.Key == System.Windows.Input.Key.Escape)
            {
                e.Handled = true;

                tb.Text = globaldevicedata.inputsource_data.source_label[inputsourceindex_].str;
            }
            else
                return;

            // undo variable length scrolling
            tb.CaretIndex = 0;
            // remove focus
            LayoutRoot.Focus();
        }

        /// <summary>
        /// Reloads the stored label whenever the box loses focus: after Return or Tab it equals
        /// what was just committed, otherwise uncommitted typing is dropped.
        /// </summary>
        private void sourcelabel_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            int i = int.Parse((sender as TextBox).Tag.ToString());
            int inputsourceindex_ = inputsourceindex(i);

            tb.Text = globaldevicedata.inputsource_data.source_label[inputsourceindex_].str;
        }

        /// <summary>
        /// Switches the input family from the clicked radio button's Tag, re-applies the layout and
        /// redraws from stored data. Nothing is sent to the device; the selection only changes
        /// which input bits the rows show and edit.
        /// </summary>
        private void source_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;

            inputselection = (INPUTSELECTION)int.Parse(rb.Tag.ToString());

            setAESControls();
            setADCControls();
            setOMNEOControls();
            Update(ref globaldevicedata.inputsource_data, false);
        }


        /// <summary>
        /// Sets or clears the pilot check bit of the row's global input and sends it; a null
        /// IsChecked counts as unchecked. enable_events is true during the send, so an Update call
        /// made before it is cleared returns without redrawing.
        /// </summary>
        private void pilotcheck_Click(object sender, RoutedEventArgs e)
        {
            int inputsourceindex_;
            CheckBox cb = sender as CheckBox;
            enable_events = true;
            int i = int.Parse(cb.Tag.ToString());
            inputsourceindex_ = inputsourceindex(i);

            BIT.setonebit(ref globaldevicedata.inputsource_data.pilotcheck, inputsourceindex_, cb.IsChecked.HasValue && (bool)cb.IsChecked);
            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTCHECK, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);

            enable_events = false;
        }

        /// <summary>
        /// Interface-check counterpart of pilotcheck_Click: same index mapping and flag handling,
        /// with the interface check bit and its own command.
        /// </summary>
        private void interfacecheck_Click(object sender, RoutedEventArgs e)
        {
            int inputsourceindex_;
            CheckBox cb = sender as CheckBox;
            enable_events = true;
            int i = int.Parse(cb.Tag.ToString());
            inputsourceindex_ = inputsourceindex(i);

            BIT.setonebit(ref globaldevicedata.inputsource_data.interfacecheck, inputsourceindex_, cb.IsChecked.HasValue && (bool)cb.IsChecked);
            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_INTERFACECHECK, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);

            enable_events = false;
        }


        /// <summary>
        /// Toggles one input bit in a channel's primary or failover mask, depending on the view,
        /// and sends that mask's command for the channel. The Tag's tens digit is the grid row,
        /// mapped to a global input bit, and its units digit the channel: tag 21 in AES mode sets
        /// or clears bit 10 of selection[1].
        /// </summary>
        private void bit_Click(object sender, RoutedEventArgs e)
        {
            int inputsourceindex_;
            ToggleButton tb = sender as ToggleButton;
            enable_events = true;
            int i = int.Parse(tb.Tag.ToString());

            int row = i % 10;
            int col = i / 10;

            inputsourceindex_ = inputsourceindex(col);

            // byte[] is a reference type, so onmask names the channel's own mask array in
            // globaldevicedata rather than a separate array.
            byte[] onmask;
            CMD cmd;

            if (inputselectionprimaryfailover == FAILOVERSELECTION.DEFAULT)
            {
                onmask = globaldevicedata.inputsource_data.selection[row].primary;
                cmd = CMD.INPUTSOURCE_DATA_PRIMARY;
            }
            else
            {
                onmask = globaldevicedata.inputsource_data.selection[row].failover;
                cmd = CMD.INPUTSOURCE_DATA_FAILOVER;
            }
            BIT.setonebit(ref onmask, inputsourceindex_, tb.IsChecked.HasValue && (bool)tb.IsChecked);

            // removed bits that should be cleared when swithing from TGXMX to OMNEO and AES3
            if (inputselection == INPUTSELECTION.ANALOG)
            {
                // After the toggle, the mask keeps only bits of the selected family: analog keeps
                // bits below nrofchannels (0 to 3 with 4 channels), AES keeps 8 to 11, OMNEO keeps
                // 12 to 19. Choosing an input in one family thus drops that channel's inputs from
                // the other families in this mask.
                for (int i_ = globaldevicedata.nrofchannels; i_ < 20; i_++)
                {
                    BIT.setonebit(ref onmask, i_, false);
                }
            }

            if (inputselection == INPUTSELECTION.AES)
            {
                for (int i_ = 0; i_ < 8; i_++)      // clears analog inputs
                {
                    BIT.setonebit(ref onmask, i_, false);
                }
                for (int i_ = 12; i_ < 20; i_++)    // clears OMNEO inputs
                {
                    BIT.setonebit(ref onmask, i_, false);
                }
            }

            if (inputselection == INPUTSELECTION.OMNEO)
            {
                for (int i_ = 0; i_ < 12; i_++)     // clears analog and AES inputs
                {
                    BIT.setonebit(ref onmask, i_, false);
                }
            }

            // The channel index goes in c; the whole structure is passed, including the mask just
            // changed.
            fnPtrCommand(globaldevicedata.hdev, cmd, row, 0, ref globaldevicedata.inputsource_data);

            enable_events = false;
        }
        /// <summary>
        /// Switches the grid between primary masks (Tag 0) and failover masks (Tag 1) and redraws
        /// from stored data; nothing is sent.
        /// </summary>
        private void primaryfailoverbtn_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;

            inputselectionprimaryfailover = (FAILOVERSELECTION)int.Parse(rb.Tag.ToString());
            Update(ref globaldevicedata.inputsource_data, false);
        }
        /// <summary>
        /// Applies the clicked mode to every channel, not only the clicked one, sending one mode
        /// command per channel. The units digit of the Tag is the mode 0 to 3 in the order Update
        /// reads it (auto, latch, primary, failover): tag 13 stores 3 for all channels.
        /// </summary>
        private void failovermode_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            enable_events = true;

            int i = int.Parse(rb.Tag.ToString());

            int row = i / 10;
            int col = i % 10;

            for (i = 0; i < globaldevicedata.nrofchannels; i++)
            {
                globaldevicedata.inputsource_data.failovermode[i] = (byte)col;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_MODE, i, 0, ref globaldevicedata.inputsource_data);
            }

            enable_events = false;

        }

        /// <summary>
        /// Sends the primary-test command for the row's global input index; no field of the data is
        /// changed here.
        /// </summary>
        private void primarytest_Click(object sender, RoutedEventArgs e)
        {
            enable_events = true;

            Button cb = sender as Button;
            int i = int.Parse(cb.Tag.ToString());
            int inputsourceindex_;
            inputsourceindex_ = inputsourceindex(i);


            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PRIMARY_TEST, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);

            enable_events = false;
        }

        /// <summary>
        /// Failover counterpart of primarytest_Click, sending the failover-test command for the
        /// row's global input index.
        /// </summary>
        private void failovertest_Click(object sender, RoutedEventArgs e)
        {
            enable_events = true;

            Button cb = sender as Button;
            int i = int.Parse(cb.Tag.ToString());
            int inputsourceindex_;
            inputsourceindex_ = inputsourceindex(i);

            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVER_TEST, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);

            enable_events = false;
        }

        /// <summary>
        /// Steps the failover time down by one second for all channels: the box text is parsed
        /// (clamped 0 to 60), lowered, formatted back as whole seconds, then written to each
        /// channel and sent per channel. Text that does not parse restores the stored value
        /// instead. Example: "0 s" gives -1, which valuetostring clamps in place to 0, so 0 is
        /// stored and sent.
        /// </summary>
        private void failovertime_ValueDown(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                value -= 1f;
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all failovertimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.failovertime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                failovertime_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// One-second step up with the same flow: "60 s" becomes 61 and is clamped back to 60
        /// before it is stored and sent.
        /// </summary>
        private void failovertime_ValueUp(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                value += 1f;
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all failovertimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.failovertime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                failovertime_ValueCancelled(sender, e);

            enable_events = false;

        }
        /// <summary>
        /// Accepts typed text: "12,6 s" parses as 12.6 and valuetostring rounds it to 13 for
        /// display, storage and sending. Focus then moves to LayoutRoot, since Update skips focused
        /// boxes and would otherwise stop refreshing this one.
        /// </summary>
        private void failovertime_ValueChanged(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all failovertimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.failovertime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                failovertime_ValueCancelled(sender, e);

            enable_events = false;

            // now remove focus
            LayoutRoot.Focus();
        }
        /// <summary>
        /// Rewrites the box from the stored time of the channel in its Tag; the stored value is
        /// itself clamped to 0 to 60 and rounded, because valuetostring takes it by ref.
        /// </summary>
        private void failovertime_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl udc = sender as UpDownControl;
            int i = int.Parse(udc.Tag.ToString());

            udc.Text = valuetostring(ref globaldevicedata.inputsource_data.failovertime[i], "s", 0f, 60f);
        }
        /// <summary>
        /// Fallback counterpart of failovertime_ValueDown: same parsing, 0 to 60 clamp, one-second
        /// step and write to every channel, sent with the fallback-time command.
        /// </summary>
        private void fallbacktime_ValueDown(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;


            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                value -= 1f;
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all fallbacktimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.fallbacktime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                fallbacktime_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// One-second step up for the fallback time of all channels; "60 s" stays 60 after the
        /// clamp.
        /// </summary>
        private void fallbacktime_ValueUp(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;


            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                value += 1f;
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all fallbacktimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.fallbacktime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                fallbacktime_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// Typed fallback time, rounded to whole seconds, written to all channels; focus is then
        /// moved off the box so Update can refresh it.
        /// </summary>
        private void fallbacktime_ValueChanged(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (timefromstring(ref label, out value, 0f, 60f))
            {
                udc.Text = valuetostring(ref value, "s", 0f, 60f);
                int i = int.Parse(udc.Tag.ToString());

                // set all fallbacktimes the same, we only support one setting for all when configured in the RemoteAMPS
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    globaldevicedata.inputsource_data.fallbacktime[i] = value;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, i, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
                fallbacktime_ValueCancelled(sender, e);

            enable_events = false;

            // now remove focus
            LayoutRoot.Focus();
        }
        /// <summary>
        /// Restores the fallback box from the stored value of its Tag channel, clamping and
        /// rounding that value in place.
        /// </summary>
        private void fallbacktime_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl udc = sender as UpDownControl;
            int i = int.Parse(udc.Tag.ToString());

            udc.Text = valuetostring(ref globaldevicedata.inputsource_data.fallbacktime[i], "s", 0f, 60f);
        }

        /// <summary>
        /// Lowers one row's trim by 0.1 dB within -30 to 12 dB and sends it for that row's global
        /// input only. valuetostring2 clamps in place but does not round, e.g. "-30.0 dB" down
        /// gives -30.1, clamped to -30 before it is stored.
        /// </summary>
        private void sourcetrim_ValueDown(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (gainfromstring(ref label, out value, -30f, 12f))
            {
                value -= 0.1f;
                udc.Text = valuetostring2(ref value, "dB", -30f, 12f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.source_trim[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                sourcetrim_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// Raises the trim by 0.1 dB: "12.0 dB" gives 12.1, clamped to 12 before storing and
        /// sending.
        /// </summary>
        private void sourcetrim_ValueUp(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (gainfromstring(ref label, out value, -30f, 12f))
            {
                value += 0.1f;
                udc.Text = valuetostring2(ref value, "dB", -30f, 12f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);


                globaldevicedata.inputsource_data.source_trim[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                sourcetrim_ValueCancelled(sender, e);

            enable_events = false;
        }
        /// <summary>
        /// Typed trim such as "-3,24 dB" parses to -3.24, is stored and sent at full precision but
        /// shown as "-3.2 dB"; focus then leaves the box.
        /// </summary>
        private void sourcetrim_ValueChanged(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (gainfromstring(ref label, out value, -30f, 12f))
            {
                udc.Text = valuetostring2(ref value, "dB", -30f, 12f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);


                globaldevicedata.inputsource_data.source_trim[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                sourcetrim_ValueCancelled(sender, e);

            enable_events = false;

            // now remove focus
            LayoutRoot.Focus();
        }
        /// <summary>
        /// Restores the trim box from the stored value of its row and moves focus away so Update
        /// can refresh it.
        /// </summary>
        private void sourcetrim_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl udc = sender as UpDownControl;
            int i = int.Parse(udc.Tag.ToString());
            int inputsourceindex_ = inputsourceindex(i);

            udc.Text = valuetostring2(ref globaldevicedata.inputsource_data.source_trim[inputsourceindex_], "dB", -30f, 12f);

            // undo variable length scrolling
            LayoutRoot.Focus();
        }

        /// <summary>
        /// Steps one row's pilot frequency down by 1 Hz within PILOT_LOWER_FREQ to
        /// PILOT_UPPER_FREQ; freqfromstring returns whole hertz and the float dummy carries the new
        /// value through valuetostring's clamp into storage. Example: "15000 Hz" gives 14999,
        /// clamped back to 15000.
        /// </summary>
        private void pilotfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (freqfromstring(ref label, out value, PILOT_LOWER_FREQ, PILOT_UPPER_FREQ))
            {
                float dummy = value - 1;
                udc.Text = valuetostring(ref dummy, "Hz", PILOT_LOWER_FREQ, PILOT_UPPER_FREQ);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotfreq[inputsourceindex_] = dummy;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotfreq_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// One hertz up: "23000 Hz" gives 23001, clamped to 23000 before it is stored and sent.
        /// </summary>
        private void pilotfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (freqfromstring(ref label, out value, PILOT_LOWER_FREQ, PILOT_UPPER_FREQ))
            {
                float dummy = value + 1;
                udc.Text = valuetostring(ref dummy, "Hz", PILOT_LOWER_FREQ, PILOT_UPPER_FREQ);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotfreq[inputsourceindex_] = dummy;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotfreq_ValueCancelled(sender, e);

            enable_events = false;
        }
        /// <summary>
        /// Accepts typed hertz or kHz: "19.2k" becomes 19200 Hz, clamped to the pilot range, then
        /// stored, sent and unfocused.
        /// </summary>
        private void pilotfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (freqfromstring(ref label, out value, PILOT_LOWER_FREQ, PILOT_UPPER_FREQ))
            {
                float dummy = value;
                udc.Text = valuetostring(ref dummy, "Hz", PILOT_LOWER_FREQ, PILOT_UPPER_FREQ);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotfreq[inputsourceindex_] = dummy;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotfreq_ValueCancelled(sender, e);

            enable_events = false;

            // now remove focus
            LayoutRoot.Focus();
        }
        /// <summary>
        /// Restores the pilot frequency box from the stored value of its row and moves focus away.
        /// </summary>
        private void pilotfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl udc = sender as UpDownControl;
            int i = int.Parse(udc.Tag.ToString());
            int inputsourceindex_ = inputsourceindex(i);

            udc.Text = valuetostring(ref globaldevicedata.inputsource_data.pilotfreq[inputsourceindex_], "Hz", PILOT_LOWER_FREQ, PILOT_UPPER_FREQ);

            // undo variable length scrolling
            LayoutRoot.Focus();
        }


        /// <summary>
        /// Steps one row's pilot threshold down by 1 dB within -100 to -40 dB: "-100.0 dB" gives
        /// -101, clamped to -100 before storing and sending.
        /// </summary>
        private void pilotthresh_ValueDown(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (gainfromstring(ref label, out value, -100f, -40f))
            {
                value -= 1f;
                udc.Text = valuetostring2(ref value, "dB", -100f, -40f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotthresh[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotthresh_ValueCancelled(sender, e);

            enable_events = false;
        }

        /// <summary>
        /// One decibel up: "-40.0 dB" gives -39, clamped to -40.
        /// </summary>
        private void pilotthresh_ValueUp(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;

            string label = udc.Text;
            if (gainfromstring(ref label, out value, -100f, -40f))
            {
                value += 1f;
                udc.Text = valuetostring2(ref value, "dB", -100f, -40f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotthresh[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotthresh_ValueCancelled(sender, e);

            enable_events = false;
        }
        /// <summary>
        /// Typed threshold, clamped to -100 to -40 dB and stored unrounded, while the box shows one
        /// decimal.
        /// </summary>
        private void pilotthresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            float value;
            UpDownControl udc = sender as UpDownControl;
            enable_events = true;


            string label = udc.Text;
            if (gainfromstring(ref label, out value, -100f, -40f))
            {
                udc.Text = valuetostring2(ref value, "dB", -100f, -40f);

                int i = int.Parse(udc.Tag.ToString());
                int inputsourceindex_ = inputsourceindex(i);

                globaldevicedata.inputsource_data.pilotthresh[inputsourceindex_] = value;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, inputsourceindex_, 0, ref globaldevicedata.inputsource_data);
            }
            else
                pilotthresh_ValueCancelled(sender, e);

            enable_events = false;
        }
        /// <summary>
        /// Restores the threshold box from the stored value of its row, clamping that value in
        /// place.
        /// </summary>
        private void pilotthresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl udc = sender as UpDownControl;
            int i = int.Parse(udc.Tag.ToString());
            int inputsourceindex_ = inputsourceindex(i);

            udc.Text = valuetostring2(ref globaldevicedata.inputsource_data.pilotthresh[inputsourceindex_], "dB", -100f, -40f);
        }

        private void b00_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region Helper functions
        /// <summary>
        /// Reads a frequency from free text: digits and the decimal mark are collected (a comma
        /// counts as a point), spaces are skipped, k or K multiplies by 1000 and ends the scan, and
        /// any other character ends it too. The result is rounded to whole hertz and clamped to
        /// min..max; false means nothing parsed, as with empty text or text starting with a letter.
        /// Examples: "19000 Hz" gives 19000, "19,5 kHz" gives 19500.
        /// </summary>
        private bool freqfromstring(ref string s, out int value, int min = 20, int max = 20000)
        {
            value = 0;
            int kHz = 0;
            int decimalpoint = 0;
            string valuestr = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.' || c == ','))
                {
                    if (c == ',')       // some countries use a comma as decimal point, so we convert them before converting the string to float value
                    {
                        valuestr += '.';
                    }
                    else
                    {
                        valuestr += c;
                    }
                    continue;
                }

                if (c == '.' || c == ',')   // only accept 1 decimal point
                {
                    if (decimalpoint == 0)
                    {
                        valuestr += ".";
                        decimalpoint = 1;
                        continue;
                    }
                }

                // k ends the scan, so digits after it are ignored: "19k5" reads as 19000.
                if (c == 'k' || c == 'K')
                {
                    kHz = 1;
                    break;
                }

                if (c != ' ')
                    break;
            }

            float tempval = 0;
            // Invariant culture, so the point collected above is the decimal separator whatever
            // the system locale.
            if (float.TryParse(s: valuestr, style: NumberStyles.Float | NumberStyles.AllowThousands, provider: CultureInfo.InvariantCulture, result: out tempval))
            {
                if (kHz == 1)       // convert kHz to Hz
                    tempval *= 1000;

                // Adding 0.5 before truncating rounds to nearest: 19499.6 becomes 19500; the value
                // is never negative because '-' is not collected.
                value = (int)(tempval + 0.5f);
                if (value < min)
                    value = min;
                else
                    if (value > max)
                    value = max;

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Reads a level in dB from free text: digits, '.', ',' (as a point) and '-' are collected,
        /// spaces are skipped wherever they occur, and the first other character ends the scan. The
        /// parsed value is clamped to min..max without rounding. Example: "- 12,5 dB" collects
        /// "-12.5"; empty or letter-first text returns false.
        /// </summary>
        private bool gainfromstring(ref string s, out float value, float min = -80f, float max = 0f)
        {
            value = 0;
            string valuestr = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.' || c == ',' || c == '-'))
                {
                    if (c == ',')       // some countries use a comma as decimal point, so we convert them before converting the string to float value
                    {
                        valuestr += '.';
                    }
                    else
                    {
                        valuestr += c;
                    }
                    continue;
                }

                if (c == ' ')
                    continue;

                if (c != ' ')
                    break;
            }

            if (float.TryParse(valuestr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value))
            {
                if (value < min)
                    value = min;
                else
                    if (value > max)
                    value = max;

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Same scan and clamp as gainfromstring with 0 to 60 as default bounds; since '-' is
        /// collected, "-5 s" parses as -5 and is then raised to min.
        /// </summary>
        bool timefromstring(ref string s, out float value, float min = 0, float max = 60)
        {
            value = 0;
            string valuestr = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.' || c == ',' || c == '-'))
                {
                    if (c == ',')       // some countries use a comma as decimal point, so we convert them before converting the string to float value
                    {
                        valuestr += '.';
                    }
                    else
                    {
                        valuestr += c;
                    }
                    continue;
                }

                if (c == ' ')
                    continue;

                if (c != ' ')
                    break;

            }

            if (float.TryParse(valuestr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value))
            {
                if (value < min)
                    value = min;
                else
                    if (value > max)
                    value = max;

                return true;
            }
            else
                return false;
        }


        /// <summary>
        /// Maps a row in the selected family to its global input bit: analog adds 0, AES 8, OMNEO
        /// 12, so OMNEO row 3 is bit 15. Handlers call it with the row taken from a control's Tag.
        /// </summary>
        private int inputsourceindex(int idx)
        {
            switch (inputselection)
            {
                case INPUTSELECTION.ANALOG: break;
                case INPUTSELECTION.AES:
                    idx += 8;
                    break;
                case INPUTSELECTION.OMNEO:
                    idx += 8 + 4;
                    break;
            }
            return idx;
        }

        /// <summary>
        /// Clamps value to min..max, rounds it to an integer, writes that integer back through ref
        /// and returns it with a space and the unit: 2.5 with "s" gives "3 s". Callers passing a
        /// stored field therefore round and clamp the field itself.
        /// </summary>
        private string valuetostring(ref float value, string unit = "", float min = 20f, float max = 20000f)
        {
            if (value < min)
                value = min;
            else
                if (value > max)
                value = max;

            // The cast truncates toward zero, so adding or subtracting 0.5 by sign rounds half
            // away from zero: -2.5 gives -3, and 0 takes the second branch and stays 0.
            int dummy = (int)(value > 0f ? (value + 0.5f) : (value - 0.5f));
            value = dummy;
            string s;
            s = dummy.ToString(CultureInfo.InvariantCulture);
            s = s + " " + unit;
            return s;
        }
        /// <summary>
        /// Clamps value through ref and returns it with one decimal and no unit, e.g. -3.04 gives
        /// "-3.0".
        /// </summary>
        private string gainvaluetostring(ref float value, string fmt = "", float min = 20f, float max = 20000f)
        {
            if (value < min)
                value = min;
            else
                if (value > max)
                value = max;

            string s;
            s = value.ToString("F01", CultureInfo.InvariantCulture);
            return s;
        }

        /// <summary>
        /// Clamps value through ref but leaves it unrounded, returning one decimal plus the unit:
        /// -30.04 with "dB" and min -30 becomes -30 and "-30.0 dB". Trim and threshold use it, so
        /// their stored values keep more precision than the box shows.
        /// </summary>
        private string valuetostring2(ref float value, string unit = "", float min = 20f, float max = 20000f)
        {
            if (value < min)
                value = min;
            else
                if (value > max)
                value = max;

            string s;
            s = value.ToString("F01", CultureInfo.InvariantCulture);
            s = s + " " + unit;
            return s;
        }
        #endregion

    }
}
