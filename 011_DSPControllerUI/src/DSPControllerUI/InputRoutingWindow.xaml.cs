/*
 * Drives a WPF panel that shows and edits a device's input routing: for each output channel, which
 * input sources are selected as primary and as failover, plus per-source labels, trims, pilot and
 * interface checks, lamps and level meters. All state lives in globaldevicedata.inputsource_data.
 * Update copies it into the controls. The handlers that change a setting edit that struct and then
 * call the native fnPtrCommand with a CMD naming the changed part and a channel or source index.
 * Source selections form a 20-bit field split into three banks (bits 0–7, 8–11 and 12–19), chosen
 * by inputselection, and inputsourceindex maps an on-screen row to a bit in the current bank.
 * handleevents is false while Update runs with events false, so changes caused by a refresh are
 * not sent back, and the layout methods read nrofchannels from globaldevicedata, which must
 * therefore be filled before they run.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Runtime.InteropServices;
using System.Globalization;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for InputRoutingWindow.xaml
    /// </summary>
    public partial class InputRoutingWindow : UserControl
    {
        /// <summary>
        /// Shared device state. hdev is the handle passed to every native call, nrofchannels sizes
        /// the layout, and inputsource_data is the struct that Update displays and the handlers
        /// edit before sending.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Gate for outgoing commands. Update sets it to its events argument for the length of a
        /// refresh and back to true at the end, and the handlers send nothing to the device while
        /// it is false.
        /// </summary>
        bool handleevents;

        /// <summary>
        /// Native entry point for every exchange with the device. cmd selects which part of the
        /// input-source data is meant, c and idx carry a channel or source index, and data is
        /// passed by ref, so the library reads the current struct and any values it writes back
        /// land in it.
        /// </summary>
        [DllImport("TGXDSPUI")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MINPUTSOURCE_DATA data);

        /// <summary>
        /// Selection toggles indexed [row, channel]. The row is the button's position within the
        /// current bank, and the single channel column matches the one-element per-channel arrays
        /// below. bit_Click decodes the same layout from each button's Tag.
        /// </summary>
        ToggleButton[,] bitarray = new ToggleButton[8, 1];
        /// <summary>
        /// Per-channel controls with one slot per channel column. setNrOfChannels and Update index
        /// them by channel number.
        /// </summary>
        Label[] channellabel = new Label[1];
        Label[] channellabel_ = new Label[1];
        Rectangle[] primarystate = new Rectangle[1];
        Rectangle[] failoverstate = new Rectangle[1];
        QuasaRel.UpDownControl[] failovertime = new QuasaRel.UpDownControl[1];
        QuasaRel.UpDownControl[] fallbacktime = new QuasaRel.UpDownControl[1];
        /// <summary>
        /// Per-row controls for the eight source rows on screen. The row number is not the data
        /// index; inputsourceindex derives that from the current bank.
        /// </summary>
        Label[] source = new Label[8];
        TextBox[] sourcelabel = new TextBox[8];
        Rectangle[] sourcevu = new Rectangle[8];
        Rectangle[] sourcevubkg = new Rectangle[8];
        QuasaRel.UpDownControl[] sourcetrim = new QuasaRel.UpDownControl[8];
        CheckBox[] pilotcheck = new CheckBox[8];
        Rectangle[] pilotstate = new Rectangle[8];
        CheckBox[] interfacecheck = new CheckBox[8];
        Rectangle[] interfacestate = new Rectangle[8];
        QuasaRel.UpDownControl[] pilotfreq = new QuasaRel.UpDownControl[8];
        QuasaRel.UpDownControl[] pilotthresh = new QuasaRel.UpDownControl[8];
        RadioButton[] fallback_auto = new RadioButton[1];
        RadioButton[] fallback_latch = new RadioButton[1];
        RadioButton[] fallback_failover = new RadioButton[1];
        RadioButton[] fallback_primary = new RadioButton[1];

        /// <summary>
        /// Current bank of source bits: 0 shows bits 0–7, 1 shows bits 8–11 and 2 shows bits 12–19.
        /// Update and inputsourceindex treat any other value as 0.
        /// </summary>
        int inputselection;
        /// <summary>
        /// When 0, the toggles show and edit each channel's primary selection; any other value
        /// switches them to the failover selection.
        /// </summary>
        int inputselectionprimaryfailover;

        /// <summary>
        /// Collects the named XAML elements into the arrays so the rest of the class can address
        /// them by row and channel. InitializeComponent must run first, because the named fields
        /// stay null until the markup is loaded.
        /// </summary>
        public InputRoutingWindow()
        {
            InitializeComponent();
            // Row index first, then channel column; the second index is 0 throughout because only
            // one column exists.
            bitarray[0, 0] = b00;
            bitarray[1, 0] = b10;
            bitarray[2, 0] = b20;
            bitarray[3, 0] = b30;
            bitarray[4, 0] = b40;
            bitarray[5, 0] = b50;
            bitarray[6, 0] = b60;
            bitarray[7, 0] = b70;

            channellabel[0] = channellabel1;
            channellabel_[0] = channellabel_1;
            primarystate[0] = primarystate1;
            failoverstate[0] = failoverstate1;
            failovertime[0] = failovertime1;
            fallbacktime[0] = fallbacktime1;
            fallback_auto[0] = fallback_auto1;
            fallback_latch[0] = fallback_latch1;
            fallback_primary[0] = fallback_primary1;
            fallback_failover[0] = fallback_failover1;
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
            sourcevu[0]  = sourcevu1;
            sourcevu[1]  = sourcevu2;
            sourcevu[2]  = sourcevu3;
            sourcevu[3]  = sourcevu4;
            sourcevu[4]  = sourcevu5;
            sourcevu[5]  = sourcevu6;
            sourcevu[6]  = sourcevu7;
            sourcevu[7]  = sourcevu8;
            sourcevubkg[0] = sourcevubkg1;
            sourcevubkg[1] = sourcevubkg2;
            sourcevubkg[2] = sourcevubkg3;
            sourcevubkg[3] = sourcevubkg4;
            sourcevubkg[4] = sourcevubkg5;
            sourcevubkg[5] = sourcevubkg6;
            sourcevubkg[6] = sourcevubkg7;
            sourcevubkg[7] = sourcevubkg8;
            sourcetrim[0] = sourcetrim1;
            sourcetrim[1] = sourcetrim2;
            sourcetrim[2] = sourcetrim3;
            sourcetrim[3] = sourcetrim4;
            sourcetrim[4] = sourcetrim5;
            sourcetrim[5] = sourcetrim6;
            sourcetrim[6] = sourcetrim7;
            sourcetrim[7] = sourcetrim8;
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
            // Setting IsChecked in code raises Checked but not Click, so source_Click and
            // primaryfailoverbtn_Click do not run here, and both selection fields keep their
            // default of 0.
            analogRBtn.IsChecked = true;
            primaryRBtn.IsChecked = true;
        }

        /// <summary>
        /// Runs when the panel is shown or hidden. The device is told the new visibility through a
        /// full INPUTSOURCE_DATA exchange, and when the panel is shown the controls are refreshed
        /// without sending commands back.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Records the new visibility in the shared data so that it travels with the call
            // below.
            globaldevicedata.inputsource_data.visible = (bool)(e.NewValue);
            // The exchange happens before Update, so any values the library writes into
            // inputsource_data are the ones displayed.
            fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA, 0, 0, ref globaldevicedata.inputsource_data);
            if (globaldevicedata.inputsource_data.visible) Update(ref globaldevicedata.inputsource_data, false);
        }

        /// <summary>
        /// Applies the layout for bank 0 and does nothing in the other banks, so the three
        /// set*Controls methods can be called in a row and only the one for the current bank takes
        /// effect. Rows at or above nrofchannels are hidden (with 4 channels, rows 4–7 go),
        /// interface checks are hidden on every row, and pilot controls are shown on the rows that
        /// remain.
        /// </summary>
        private void setADCControls()
        {
            // which bits to display
            if (inputselection == 0)
            {
                int i;
                // hide bits outside nrofchannels
                for (i = globaldevicedata.nrofchannels; i < 8; i++)
                {
                    source[i].Visibility = 
                        sourcelabel[i].Visibility = 
                        sourcevu[i].Visibility = 
                        sourcevubkg[i].Visibility = 
                        sourcetrim[i].Visibility = 
                        pilotcheck[i].Visibility = 
                        pilotstate[i].Visibility = 
                        pilotfreq[i].Visibility =
                        pilotthresh[i].Visibility =
                        bitarray[i, 0].Visibility = Visibility.Hidden;
                }
                // hide interface checks for ADC
                for (i = 0; i < 8; i++)
                {
                    interfacecheck[i].Visibility = 
                    interfacestate[i].Visibility = Visibility.Hidden;
                }
                // hide support for interface check
                interfacefaillabel.Visibility = Visibility.Hidden;

                // show pilot controls on ADC
                pilotfaillabel.Visibility = pilotfreqlabel.Visibility = pilotthreshlabel.Visibility = Visibility.Visible;
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Visible;        
                }
            }
        }

        /// <summary>
        /// Layout for bank 1, with no effect in the other banks. Rows from nrofchannels up lose
        /// their source, trim, meter and interface controls. Interface checks are shown on the rows
        /// below nrofchannels, and pilot controls and their labels are hidden on all eight rows.
        /// </summary>
        private void setAESControls()
        {
            // which bits to display
            if (inputselection == 1)
            {
                int i;
                // hide bits outside nrofchannels
                for(i = globaldevicedata.nrofchannels; i < 8; i++)
                {
                    source[i].Visibility = 
                        sourcelabel[i].Visibility = 
                        sourcevu[i].Visibility = 
                        sourcevubkg[i].Visibility = 
                        sourcetrim[i].Visibility = 
                        interfacecheck[i].Visibility = 
                        interfacestate[i].Visibility = 
                        bitarray[i,0].Visibility = Visibility.Hidden;

                }

                // show interface checks for AES
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    interfacecheck[i].Visibility = interfacestate[i].Visibility = Visibility.Visible;
                }
                // show support for interface check
                interfacefaillabel.Visibility = Visibility.Visible;

                // hide pilot controls on AES
                pilotfaillabel.Visibility = pilotfreqlabel.Visibility = pilotthreshlabel.Visibility = Visibility.Hidden;
                for (i = 0; i < 8; i++)
                {
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Hidden;
                }
            }
        }

        /// <summary>
        /// Layout for bank 2. It shows again the rows from nrofchannels up that the other two
        /// layouts hide, and turns on pilot and interface controls on all eight rows. No layout
        /// ever hides rows below nrofchannels, so they need no change here.
        /// </summary>
        private void setOMNEOControls()
        {
            // which bits to display
            if (inputselection == 2)
            {
                int i;
                // show bits outside nrofchannels
                for (i = globaldevicedata.nrofchannels; i < 8; i++)
                {
                    source[i].Visibility = sourcelabel[i].Visibility = sourcevu[i].Visibility = sourcevubkg[i].Visibility = sourcetrim[i].Visibility = bitarray[i, 0].Visibility = Visibility.Visible;
                }
                // show pilot and interface check and settings
                for (i = 0; i < 8; i++)
                {
                    pilotcheck[i].Visibility = pilotstate[i].Visibility = interfacecheck[i].Visibility = interfacestate[i].Visibility = pilotfreq[i].Visibility = pilotthresh[i].Visibility = Visibility.Visible;
                }
                // show support for interface check
                interfacefaillabel.Visibility = Visibility.Visible;

                // show pilot on OMNEO
                pilotfaillabel.Visibility = pilotfreqlabel.Visibility = pilotthreshlabel.Visibility = Visibility.Visible;
   
            }
        }

        /// <summary>
        /// True when the channel's primary selection has any bit set in the searched range, which
        /// spans all three banks. A result of -1 from BIT.findonebitset is read as no source
        /// chosen, and Update then greys out the primary lamp.
        /// </summary>
        private bool IsChannelPrimaryConfigured(ref MINPUTSOURCE_DATA inputsource_data, int c)
        {
            return (BIT.findonebitset(ref inputsource_data.selection[c].primary, 0, 20) != -1);
        }

        /// <summary>
        /// Same test on the failover selection; Update greys the failover lamp when it returns
        /// false.
        /// </summary>
        private bool IsChannelFailoverConfigured(ref MINPUTSOURCE_DATA inputsource_data, int c)
        {
            return (BIT.findonebitset(ref inputsource_data.selection[c].failover, 0, 20) != -1);
        }

        private void setFailoverModeControls()
        {
        }

        /// <summary>
        /// Parses a frequency typed by the user into whole hertz and clamps it to [min, max].
        /// Digits and '.' are kept, ',' becomes '.', spaces are skipped, and 'k' or 'K' multiplies
        /// by 1000 and ends the scan; any other character also ends it. Example: "19,5 kHz" gives
        /// "19.5" plus the kilo flag, so 19500, and "2k5" stops at 'k' and gives 2000. Returns
        /// false with value 0 when nothing parseable remains, as with an empty box or "1.2.3".
        /// </summary>
        bool freqfromstring(ref string s, out int value, int min = 20, int max = 20000)
        {
            value = 0;
            int haskilo = 0;
            int decpoint = 0;
            string ss = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',')
                {
                    if(c!=',')
                        ss += c;
                    else
                        ss += '.';
                    continue;
                }
                if (c == '.' || c == ',')
                {
                    if (decpoint == 0)
                    {
                        ss += '.';
                        decpoint = 1;
                        continue;
                    }
                }
                if (c == 'k' || c == 'K')
                {
                    haskilo = 1;
                    break;
                }
                if (c != ' ') break;
            }
            float v = 0;
            // Commas never reach the parser because they were turned into points. So "1,000"
            // parses as 1.0, rounds to 1 and is clamped up to the default minimum of 20.
            if (float.TryParse(ss, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out v))
            {
                if (haskilo == 1) v = (v * 1000);
                // Adding 0.5 before truncating rounds to the nearest hertz. The scan keeps no
                // minus sign, so v is never negative here, and 19.5 becomes 20.
                value = (int)(v + 0.5f);
                if (value < min)
                {
                    value = min;
                }
                else if (value > max)
                {
                    value = max;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Parses a gain in dB and clamps it to [min, max]. Digits, '.', ',' (turned into '.') and
        /// '-' are kept, spaces are skipped, and any other character ends the scan, so "-6,5 dB"
        /// yields -6.5. Unlike freqfromstring, the value is not rounded here; valuetostring does
        /// that later. On text with nothing parseable it returns false, and the failed TryParse
        /// leaves value at 0.
        /// </summary>
        bool gainfromstring(ref string s, out float value, float min = -80.0f, float max = 0.0f)
        {
            value = 0;
            string ss = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c != ',')
                        ss += c;
                    else
                        ss += '.';
                    continue;
                }
                // Spaces are skipped rather than ending the scan, so "- 6" becomes "-6" and "1 2"
                // becomes "12".
                if (c != ' ') break;
            }
            if (float.TryParse(ss, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value))
            {
                if (value < min)
                {
                    value = min;
                }
                else if (value > max)
                {
                    value = max;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Same scan and clamp as gainfromstring, used for the failover and fallback times in
        /// seconds with a default range of 0 to 60. For example, "2,5 s" parses as 2.5.
        /// </summary>
        bool timefromstring(ref string s, out float value, float min = 0.0f, float max = 60.0f)
        {
            value = 0;
            string ss = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c != ',')
                        ss += c;
                    else
                        ss += '.';
                    continue;
                }
                if (c != ' ') break;
            }
            if (float.TryParse(ss, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value))
            {
                if (value < min)
                {
                    value = min;
                }
                else if (value > max)
                {
                    value = max;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Maps an on-screen row to its bit index in the 20-bit source field for the current bank.
        /// Bank 0 uses the row as it is, bank 1 adds 8 and bank 2 adds 12, so row 2 is bit 10 in
        /// bank 1 and bit 14 in bank 2. Every per-source handler goes through it so stored values
        /// land on the right source.
        /// </summary>
        int inputsourceindex(int idx)
        {
            switch (inputselection)
            {
                default:
                case 0:
                    return idx;
                case 1:
                    return idx + 8;
                case 2:
                    return idx + 8 + 4;
            }
        }

        /// <summary>
        /// Clamps value to [min, max], rounds it half away from zero to a whole number, writes that
        /// back through the ref, and returns it as text followed by a space and the unit. Example:
        /// -5.5 with "dB" gives (int)(-5.5 - 0.5) = -6, so "-6 dB", and 27.0 with range -30..12
        /// gives "12 dB". Because of the write-back, callers that pass a field of the shared data
        /// round that field in place.
        /// </summary>
        private string valuetostring(ref float value, string unit = "", float min = 20.0f, float max = 20000.0f)
        {
            if (value < min)
            {
                value = min;
            }
            else if (value > max)
            {
                value = max;
            }
            int i = ((value > 0.0f) ? (int)(value + 0.5) : (int)(value - 0.5));
            value = i;
            string valuestring = i.ToString(CultureInfo.InvariantCulture);
            valuestring += " " + unit;
            return valuestring;
        }

        /// <summary>
        /// Adapts the panel to the device. It hides per-channel controls for channel columns at or
        /// above nrofchannels, copies channel short labels when the tgx flag is set, removes the
        /// bank-1 choice otherwise, and applies the layout for the current bank.
        /// </summary>
        public void setNrOfChannels()
        {
            // Only column 0 exists, so this loop runs only when nrofchannels is 0 or less, and it
            // then hides that column's toggles, lamps, time fields and mode choices.
            for (int c = globaldevicedata.nrofchannels; c < 1; c++)
            {
                for (int i = 0; i < 8; i++)
                {
                    bitarray[i, c].Visibility = Visibility.Hidden;
                }
                channellabel[c].Visibility = Visibility.Hidden;
                channellabel_[c].Visibility = Visibility.Hidden;
                primarystate[c].Visibility = Visibility.Hidden;
                failoverstate[c].Visibility = Visibility.Hidden;
                failovertime[c].Visibility = Visibility.Hidden;
                fallbacktime[c].Visibility = Visibility.Hidden;
                fallback_auto[c].Visibility = Visibility.Hidden;
                fallback_latch[c].Visibility = Visibility.Hidden;
                fallback_primary[c].Visibility = Visibility.Hidden;
                fallback_failover[c].Visibility = Visibility.Hidden;
            }
            // update the channel names
            if (globaldevicedata.tgx)
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                {
                    // Both label copies of each channel get the short label; the second copy of
                    // column 0 is hidden further down.
                    channellabel[c].Content = globaldevicedata.tgxchannelshortlabel[c];
                    channellabel_[c].Content = globaldevicedata.tgxchannelshortlabel[c];
                }
            }
            // Remove aes input option for none TGX units.
            if (!globaldevicedata.tgx)
            {
                // The button is hidden and also removed from the sp panel. Removal lets the
                // remaining choices close up, because Hidden alone keeps the button's space in the
                // layout.
                aesRBtn.Visibility = Visibility.Hidden;
                sp.Children.Remove(aesRBtn);
            }

            // For every channel column after the first, the latch, primary and failover mode
            // choices are hidden and only the auto choice is left; column 0 keeps all four.
            for (int c = 1; c < globaldevicedata.nrofchannels; c++)
            {
                fallback_latch[c].Visibility = Visibility.Hidden;
                fallback_primary[c].Visibility = Visibility.Hidden;
                fallback_failover[c].Visibility = Visibility.Hidden;
            }
            channellabel_[0].Visibility = Visibility.Hidden;

            // Only the method matching inputselection changes anything, so the order of these
            // three calls does not matter.
            setAESControls();
            setADCControls();
            setOMNEOControls();
        }

        /// <summary>
        /// Copies inputsource_data into the controls in three steps: it picks the window of source
        /// bits for the current bank, then for each channel fills the toggles from the primary or
        /// failover selection and colours the state lamps, then for each row fills the label, trim,
        /// pilot and interface fields, lamps and meter. Controls that have keyboard focus are
        /// skipped, so a refresh never replaces text the user is typing.
        /// </summary>
        public void Update(ref MINPUTSOURCE_DATA inputsource_data, bool events = true)
        {
            handleevents = events;
            // bitstart is where the bank starts in the 20-bit field and nrofbits is how many rows
            // it fills: 0/8, 8/4 or 12/8, matching inputsourceindex.
            int bitstart = 0;
            int nrofbits = 0;
            // which bits to display
            switch (inputselection)
            {
                default:
                case 0:
                    bitstart = 0;
                    nrofbits = 8;
                    break;
                case 1:
                    nrofbits = 4;
                    bitstart = 8;
                    break;
                case 2:
                    nrofbits = 8;
                    bitstart = 8 + 4;
                    break;
            }
            for (int c = 0; c < globaldevicedata.nrofchannels; c++)
            {
                byte[] selection;
                if (inputselectionprimaryfailover == 0)
                {
                    selection = inputsource_data.selection[c].primary;
                }
                else
                {
                    selection = inputsource_data.selection[c].failover;
                }
                // Row i shows bit bitstart + i, so row 1 in bank 1 shows bit 9; in bank 1 only
                // rows 0–3 are written.
                for (int i = 0, index = bitstart; i < nrofbits; i++, index++)
                {
                    bitarray[i, c].IsChecked = BIT.getonebit(ref selection, index);
                }
                // Lamp rules: when the device is offline or no source is configured, the lamp is
                // dark grey. Otherwise a set failoverstate bit for the channel turns the primary
                // lamp red and the failover lamp yellow, and a clear bit gives a green primary
                // lamp and a grey failover lamp.
                bool isprimaryconfigured = IsChannelPrimaryConfigured(ref inputsource_data, c);
                if (!inputsource_data.online || !isprimaryconfigured)
                {
                    primarystate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else if (BIT.getonebit(ref inputsource_data.failoverstate, c))
                {
                    primarystate[c].Fill = new SolidColorBrush(Colors.Red);
                }
                else
                {
                    primarystate[c].Fill = new SolidColorBrush(Colors.Green);
                }
                bool isfailoverconfigured = IsChannelFailoverConfigured(ref inputsource_data, c);
                if (!inputsource_data.online || !isfailoverconfigured)
                {
                    failoverstate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else if (BIT.getonebit(ref inputsource_data.failoverstate, c))
                {
                    failoverstate[c].Fill = new SolidColorBrush(Colors.Yellow);
                }
                else
                {
                    failoverstate[c].Fill = new SolidColorBrush(Colors.DarkGray);
                }

                // The times are displayed through valuetostring, which rounds the stored value in
                // place to whole seconds within -60..100, so 2.4 becomes 2.
                if (!failovertime[c].IsFocused)
                    failovertime[c].Text = valuetostring(ref inputsource_data.failovertime[c], "s", -60.0f, 100.0f);

                if (!fallbacktime[c].IsFocused)
                    fallbacktime[c].Text = valuetostring(ref inputsource_data.fallbacktime[c], "s", -60.0f, 100.0f);

                // Exactly one of the four mode buttons is checked for modes 0–3; any other stored
                // mode leaves all four unchecked.
                fallback_auto[c].IsChecked = inputsource_data.failovermode[c] == 0;
                fallback_latch[c].IsChecked = inputsource_data.failovermode[c] == 1;
                fallback_primary[c].IsChecked = inputsource_data.failovermode[c] == 2;
                fallback_failover[c].IsChecked = inputsource_data.failovermode[c] == 3;
            }
            // srcindex walks the same bank window as the toggles, so row i shows source bitstart +
            // i.
            for (int i = 0, srcindex = bitstart; i < nrofbits; i++, srcindex++)
            {
                string labelstr = inputsource_data.source_label[srcindex].str;
                // Skipped while the box has focus, so a label being typed is not replaced by the
                // stored one.
                if (!sourcelabel[i].IsFocused && sourcelabel[i].Text != labelstr)
                {
                    sourcelabel[i].Text = inputsource_data.source_label[srcindex].str;
                }
                // Trim, pilot frequency and threshold go through valuetostring with wide ranges.
                // Each stored value is therefore rounded to a whole number in place before it is
                // compared with the box text.
                labelstr = valuetostring(ref inputsource_data.source_trim[srcindex], "dB", -1000.0f, 1000.0f);
                if (!sourcetrim[i].IsFocused && sourcetrim[i].Text != labelstr)
                {
                    sourcetrim[i].Text = labelstr;
                }
                labelstr = valuetostring(ref inputsource_data.pilotfreq[srcindex], "Hz", 0.0f, 100000.0f);
                if (!pilotfreq[i].IsFocused && pilotfreq[i].Text != labelstr)
                {
                    pilotfreq[i].Text = labelstr;
                }

                labelstr = valuetostring(ref inputsource_data.pilotthresh[srcindex], "dB", -1000.0f, 1000.0f);
                if (!pilotthresh[i].IsFocused && pilotthresh[i].Text != labelstr)
                {
                    pilotthresh[i].Text = labelstr;
                }

                // Only focus is checked here, so a check box that holds keyboard focus keeps its
                // shown state until focus moves on.
                if (!pilotcheck[i].IsFocused)
                {
                    pilotcheck[i].IsChecked = BIT.getonebit(ref inputsource_data.pilotcheck, srcindex);
                }
                if (!interfacecheck[i].IsFocused)
                {
                    interfacecheck[i].IsChecked = BIT.getonebit(ref inputsource_data.interfacecheck, srcindex);
                }

                if (!inputsource_data.online)
                {
                    pilotstate[i].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else if (BIT.getonebit(ref inputsource_data.pilotcheck, srcindex) && !BIT.getonebit(ref inputsource_data.pilotdetect, srcindex))
                {
                    pilotstate[i].Fill = new SolidColorBrush(Colors.Red);
                }
                else
                {
                    pilotstate[i].Fill = new SolidColorBrush(Colors.Green);
                }

                if (!inputsource_data.online)
                {
                    interfacestate[i].Fill = new SolidColorBrush(Colors.DarkGray);
                }
                else if (BIT.getonebit(ref inputsource_data.interfacecheck, srcindex) && BIT.getonebit(ref inputsource_data.interfacefail, srcindex))
                {
                    interfacestate[i].Fill = new SolidColorBrush(Colors.Red);
                }
                else
                {
                    interfacestate[i].Fill = new SolidColorBrush(Colors.Green);
                }

                // The meter bar's right margin is 8 minus the source's vu value, capped at 59. A
                // vu of -20 gives 28, and a vu of -60 gives 68, which is capped to 59, so higher
                // levels leave a smaller margin.
                var margin = sourcevu[i].Margin;
                double d = (double)((8.0f) - inputsource_data.vu[srcindex]);
                if (d > 59) d = 59;
                margin.Right = d;
                sourcevu[i].Margin = margin;
                
 	            // Assigns the passed data, including the rounding applied above, to the shared
 	            // field that every handler reads and edits. It runs once per row with the same
 	            // data each time.
 	            globaldevicedata.inputsource_data = inputsource_data;
            }
            // Restored unconditionally, so user actions after a refresh send commands again even
            // if handleevents was false before Update was called.
            handleevents = true;
        }

        /// <summary>
        /// Commits a source label on Return or Tab and reverts it on Escape. The row comes from the
        /// box's Tag, which must parse as an integer, and is mapped to a source index in the
        /// current bank. The stored label is updated even when handleevents is false; only the
        /// command to the device is held back.
        /// </summary>
        private void sourcelabel_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            int tagnumber = int.Parse((sender as TextBox).Tag.ToString());
            int srcindex = inputsourceindex(tagnumber);
            if (e.Key == Key.Return || e.Key == Key.Tab)
            {
                // Marking the key handled keeps Tab from moving focus on to the next control.
                e.Handled = true;

                string s = (sender as TextBox).Text;
                globaldevicedata.inputsource_data.source_label[srcindex].str = s;
                if (handleevents)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCELABEL, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                (sender as TextBox).Text = globaldevicedata.inputsource_data.source_label[srcindex].str;
            }
        }

        /// <summary>
        /// Leaving the box without committing discards the edit by reloading the stored label.
        /// After a Return or Tab commit the stored label already matches the text, so nothing
        /// visible changes.
        /// </summary>
        private void sourcelabel_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox t = sender as TextBox;
            int tagnumber = int.Parse((sender as TextBox).Tag.ToString());
            int srcindex = inputsourceindex(tagnumber);
            t.Text = globaldevicedata.inputsource_data.source_label[srcindex].str;
        }

        /// <summary>
        /// Switches the bank to the radio button's Tag (0, 1 or 2), re-applies the layout for it,
        /// and refreshes all rows from the stored data without sending anything.
        /// </summary>
        private void source_Click(object sender, RoutedEventArgs e)
        {
            RadioButton t = sender as RadioButton;
            inputselection = int.Parse(t.Tag.ToString());
            setAESControls();
            setADCControls();
            setOMNEOControls();
            Update(ref globaldevicedata.inputsource_data, false);
        }

        /// <summary>
        /// Turns pilot checking on or off for this row's source by setting its bit in the
        /// pilotcheck field, then sends INPUTSOURCE_DATA_PILOTCHECK with the source index. Testing
        /// IsChecked == true treats an indeterminate state as off.
        /// </summary>
        private void pilotcheck_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                CheckBox t = sender as CheckBox;
                int tagnumber = int.Parse(t.Tag.ToString());
                int srcindex = inputsourceindex(tagnumber);
                BIT.setonebit(ref globaldevicedata.inputsource_data.pilotcheck, srcindex, t.IsChecked == true);
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTCHECK, srcindex, 0, ref globaldevicedata.inputsource_data);
            }
        }

        /// <summary>
        /// Same steps as pilotcheck_Click, applied to the interfacecheck field and command.
        /// </summary>
        private void interfacecheck_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                CheckBox t = sender as CheckBox;
                int tagnumber = int.Parse(t.Tag.ToString());
                int srcindex = inputsourceindex(tagnumber);
                BIT.setonebit(ref globaldevicedata.inputsource_data.interfacecheck, srcindex, t.IsChecked == true);
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_INTERFACECHECK, srcindex, 0, ref globaldevicedata.inputsource_data);
            }
        }

        private void bit_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void bit_Unchecked(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Toggles one source in one channel's selection. The Tag's units digit is the channel
        /// column and its tens digit the row, so tag 30 in bank 1 means channel 0, row 3, bit 11.
        /// The primary or failover selection is edited according to inputselectionprimaryfailover,
        /// the bit is set or cleared, and bits of the other banks are cleared before the matching
        /// command is sent.
        /// </summary>
        private void bit_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                ToggleButton b = sender as ToggleButton;
                int tagnumber = int.Parse(b.Tag.ToString());
                // column number
                int bit = tagnumber % 10;
                // offset from start of bits on screen
                int bitoffset = tagnumber / 10;
                // index into channelsource bits
                int index = inputsourceindex(bitoffset);

                byte[] selection;
                CMD cmd;

                if (inputselectionprimaryfailover == 0)
                {
                    selection = globaldevicedata.inputsource_data.selection[bit].primary;
                    cmd = CMD.INPUTSOURCE_DATA_PRIMARY;
                }
                else
                {
                    selection = globaldevicedata.inputsource_data.selection[bit].failover;
                    cmd = CMD.INPUTSOURCE_DATA_FAILOVER;
                }
                BIT.setonebit(ref selection, index, b.IsChecked == true);

                // Bank 0 clears everything from nrofchannels up to bit 19; with 2 channels that is
                // bits 2–19, which removes the bank-1 and bank-2 bits along with bank-0 bits at or
                // above the channel count.
                if (inputselection == 0)
                {
                    // selecting an ADC clears the bits from nrofchannels upwards
                    for (int i = globaldevicedata.nrofchannels; i < 20; i++)
                    {
                        BIT.setonebit(ref selection, i, false);
                    }
                }
                else if(inputselection == 1)
                {
                    // selecting AES clears the ADC and network bits
                    for (int i = 0; i < 8; i++)
                    {
                        BIT.setonebit(ref selection, i, false);
                    }
                    // Bits 8–11, the current bank, are left as they are.
                    for (int i = 12; i < 20; i++)
                    {
                        BIT.setonebit(ref selection, i, false);
                    }
                }
                else if (inputselection == 2)
                {
                    // selecting network clears the ADC and AES bits
                    for (int i = 0; i < 12; i++)
                    {
                        BIT.setonebit(ref selection, i, false);
                    }
                }
  
                // c carries the channel number; the toggled source travels only inside the
                // selection sent with the data.
                fnPtrCommand(globaldevicedata.hdev, cmd, bit, 0, ref globaldevicedata.inputsource_data);
            }
        }

        /// <summary>
        /// Switches the toggles between the primary selection (Tag 0) and the failover selection,
        /// and redraws them without sending commands.
        /// </summary>
        private void primaryfailoverbtn_Click(object sender, RoutedEventArgs e)
        {
            RadioButton t = sender as RadioButton;
            inputselectionprimaryfailover = int.Parse(t.Tag.ToString());
            Update(ref globaldevicedata.inputsource_data, false);
        }

        /// <summary>
        /// The Tag packs channel and mode: the tens digit is the channel and the units digit the
        /// mode. Tag 2 means channel 0, mode 2, the mode Update shows with fallback_primary. The
        /// byte is stored and then sent with INPUTSOURCE_DATA_MODE for that channel.
        /// </summary>
        private void failovermode_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                RadioButton t = sender as RadioButton;
                int tagnumber = int.Parse(t.Tag.ToString());
                int channel = tagnumber / 10;
                int mode = tagnumber % 10;
                globaldevicedata.inputsource_data.failovermode[channel] = (byte)mode;
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_MODE, channel, 0, ref globaldevicedata.inputsource_data);
            }
        }

        /// <summary>
        /// Sends a primary test request for the source index derived from the Tag and the current
        /// bank; the stored data is not changed first.
        /// </summary>
        private void primarytest_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                Button t = sender as Button;
                int tagnumber = int.Parse(t.Tag.ToString());
                int srcindex = inputsourceindex(tagnumber);
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PRIMARY_TEST, srcindex, 0, ref globaldevicedata.inputsource_data);
            }
        }

        /// <summary>
        /// Sends a failover test request for the source index derived from the Tag and the current
        /// bank, with no change to the stored data.
        /// </summary>
        private void failovertest_Click(object sender, RoutedEventArgs e)
        {
            if (handleevents)
            {
                Button t = sender as Button;
                int tagnumber = int.Parse(t.Tag.ToString());
                int srcindex = inputsourceindex(tagnumber);
                fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVER_TEST, srcindex, 0, ref globaldevicedata.inputsource_data);
            }
        }







        /// <summary>
        /// Steps the failover time down one second. The box text is parsed and clamped to 0..60, 1
        /// is subtracted, and valuetostring clamps and rounds again: "2.6 s" gives 1.6, shown and
        /// stored as 2, while "0 s" stays at 0. The Tag is used directly as the channel index, and
        /// text that does not parse is replaced by the stored value.
        /// </summary>
        private void failovertime_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                flvalue = flvalue - 1.0f;
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                // With handleevents false the box shows the new value, but neither the stored time
                // nor the device changes.
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.failovertime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                failovertime_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Steps up one second with the same parse, clamp and rounding as failovertime_ValueDown;
        /// "60 s" stays at 60.
        /// </summary>
        private void failovertime_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                flvalue = flvalue + 1.0f;
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.failovertime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                failovertime_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Commits a typed failover time: it is parsed, clamped to 0..60 and rounded to whole
        /// seconds ("12,7" becomes 13), then stored and sent for the channel in the Tag.
        /// </summary>
        private void failovertime_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.failovertime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FAILOVERTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                failovertime_ValueCancelled(sender, e);
            }
            // Asks for focus on this panel so the box stops holding it; Update leaves a focused
            // box's text alone.
            this.Focus();
        }
        /// <summary>
        /// Restores the box from the stored failover time; valuetostring also clamps and rounds the
        /// stored value to 0..60 in place.
        /// </summary>
        private void failovertime_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int tagnumber = int.Parse(b.Tag.ToString());
            b.Text = valuetostring(ref globaldevicedata.inputsource_data.failovertime[tagnumber], "s", 0.0f, 60.0f);
        }



        /// <summary>
        /// Fallback-time counterpart of failovertime_ValueDown, with the same 0..60 range and
        /// one-second step, writing fallbacktime and sending INPUTSOURCE_DATA_FALLBACKTIME for the
        /// channel in the Tag.
        /// </summary>
        private void fallbacktime_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                flvalue = flvalue - 1.0f;
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.fallbacktime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                fallbacktime_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// One second up: "59.7" gives 60.7, which is clamped to 60.
        /// </summary>
        private void fallbacktime_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                flvalue = flvalue + 1.0f;
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.fallbacktime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                fallbacktime_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Commits a typed fallback time, so "-3" is clamped to 0, then asks for focus on this
        /// panel as failovertime_ValueChanged does.
        /// </summary>
        private void fallbacktime_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (timefromstring(ref s, out flvalue, 0.0f, 60.0f))
            {
                b.Text = valuetostring(ref flvalue, "s", 0.0f, 60.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    globaldevicedata.inputsource_data.fallbacktime[tagnumber] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_FALLBACKTIME, tagnumber, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                fallbacktime_ValueCancelled(sender, e);
            }
            this.Focus();
        }
        /// <summary>
        /// Reloads the stored fallback time and rounds it in place.
        /// </summary>
        private void fallbacktime_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int tagnumber = int.Parse(b.Tag.ToString());
            b.Text = valuetostring(ref globaldevicedata.inputsource_data.fallbacktime[tagnumber], "s", 0.0f, 60.0f);
        }














        /// <summary>
        /// Steps a source trim down by 1 dB within -30..12. Parsing keeps fractions, so "-5.5 dB"
        /// becomes -6.5 and is rounded away from zero to -7. Unlike the time handlers, the Tag is a
        /// row, mapped to the source index in the current bank.
        /// </summary>
        private void sourcetrim_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out flvalue, -30.0f, 12.0f))
            {
                flvalue = flvalue - 1.0f;
                b.Text = valuetostring(ref flvalue, "dB", -30.0f, 12.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.source_trim[srcindex] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                sourcetrim_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Up by 1 dB: "-6,5" becomes -5.5 and rounds to -6, and "12 dB" stays at 12.
        /// </summary>
        private void sourcetrim_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out flvalue, -30.0f, 12.0f))
            {
                flvalue = flvalue + 1.0f;
                b.Text = valuetostring(ref flvalue, "dB", -30.0f, 12.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.source_trim[srcindex] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                sourcetrim_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Commits a typed trim, clamped to -30..12 and rounded to whole dB. Unlike the time
        /// handlers, it leaves focus where it is.
        /// </summary>
        private void sourcetrim_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float flvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out flvalue, -30.0f, 12.0f))
            {
                b.Text = valuetostring(ref flvalue, "dB", -30.0f, 12.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.source_trim[srcindex] = flvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_SOURCETRIM, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                sourcetrim_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Reloads the stored trim for this row's source and rounds it in place within -30..12.
        /// </summary>
        private void sourcetrim_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int tagnumber = int.Parse(b.Tag.ToString());
            int srcindex = inputsourceindex(tagnumber);
            b.Text = valuetostring(ref globaldevicedata.inputsource_data.source_trim[srcindex], "dB", -30.0f, 12.0f);
        }









        /// <summary>
        /// Steps a pilot frequency down by 1 Hz. freqfromstring clamps to its default 20..20000
        /// before valuetostring clamps to 15000..23000, so the result lands in 15000..20000. For
        /// example, "19.5k" gives 19499, "22000" is cut to 20000 and then becomes 19999, and "100"
        /// becomes 99 and is raised to 15000.
        /// </summary>
        private void pilotfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int intvalue;
            string s = b.Text;
            if (freqfromstring(ref s, out intvalue))
            {
                float fvalue = intvalue - 1;
                b.Text = valuetostring(ref fvalue, "Hz", 15000, 23000);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotfreq[srcindex] = fvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotfreq_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Up by 1 Hz under the same two clamps, so 19999 becomes 20000 and "14k" becomes 14001,
        /// which is raised to 15000.
        /// </summary>
        private void pilotfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int intvalue;
            string s = b.Text;
            if (freqfromstring(ref s, out intvalue))
            {
                float fvalue = intvalue + 1;
                b.Text = valuetostring(ref fvalue, "Hz", 15000, 23000);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotfreq[srcindex] = fvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotfreq_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Commits a typed frequency in whole hertz; the 'k' suffix is honoured, so "18k" stores
        /// 18000.
        /// </summary>
        private void pilotfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int intvalue;
            string s = b.Text;
            if (freqfromstring(ref s, out intvalue))
            {
                float fvalue = intvalue;
                b.Text = valuetostring(ref fvalue, "Hz", 15000, 23000);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotfreq[srcindex] = fvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTFREQ, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotfreq_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Reloads the stored frequency for this row's source, clamping and rounding it in place to
        /// 15000..23000.
        /// </summary>
        private void pilotfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int tagnumber = int.Parse(b.Tag.ToString());
            int srcindex = inputsourceindex(tagnumber);
            b.Text = valuetostring(ref globaldevicedata.inputsource_data.pilotfreq[srcindex], "Hz", 15000, 23000);
        }









        /// <summary>
        /// Steps a pilot threshold down by 1 dB within -100..-40: "-60 dB" becomes -61, and "-100"
        /// stays at -100.
        /// </summary>
        private void pilotthresh_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float intvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out intvalue, -100.0f, -40.0f))
            {
                intvalue = intvalue - 1.0f;
                b.Text = valuetostring(ref intvalue, "dB", -100.0f, -40.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotthresh[srcindex] = intvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotthresh_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Up by 1 dB: "-40" stays at -40, and "-55,4" gives -54.4, which rounds to -54.
        /// </summary>
        private void pilotthresh_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float intvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out intvalue, -100.0f, -40.0f))
            {
                intvalue = intvalue + 1.0f;
                b.Text = valuetostring(ref intvalue, "dB", -100.0f, -40.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotthresh[srcindex] = intvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotthresh_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Commits a typed threshold; a positive entry such as "6" is clamped to -40.
        /// </summary>
        private void pilotthresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            float intvalue;
            string s = b.Text;
            if (gainfromstring(ref s, out intvalue, -100.0f, -40.0f))
            {
                b.Text = valuetostring(ref intvalue, "dB", -100.0f, -40.0f);
                if (handleevents)
                {
                    int tagnumber = int.Parse(b.Tag.ToString());
                    int srcindex = inputsourceindex(tagnumber);
                    globaldevicedata.inputsource_data.pilotthresh[srcindex] = intvalue;
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTSOURCE_DATA_PILOTTHRESH, srcindex, 0, ref globaldevicedata.inputsource_data);
                }
            }
            else
            {
                pilotthresh_ValueCancelled(sender, e);
            }
        }

        /// <summary>
        /// Reloads the stored threshold for this row's source, clamping and rounding it in place to
        /// -100..-40.
        /// </summary>
        private void pilotthresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl b = sender as QuasaRel.UpDownControl;
            int tagnumber = int.Parse(b.Tag.ToString());
            int srcindex = inputsourceindex(tagnumber);
            b.Text = valuetostring(ref globaldevicedata.inputsource_data.pilotthresh[srcindex], "dB", -100.0f, -40.0f);
        }

        private void b00_Click(object sender, RoutedEventArgs e)
        {

        }




    }
}
