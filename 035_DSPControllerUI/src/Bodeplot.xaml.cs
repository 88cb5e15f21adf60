/*
 * Draws the magnitude or phase response of a DSP signal chain as WPF polylines, and lets the user
 * drag marker ellipses to edit filter frequency, gain and Q. Per-band responses live in PIXELS
 * buffers. CalculateFilter0 combines them into stage totals, and each stage seeds the next in the
 * order inputs, line-array EQ, channel EQ, crossover and FIR, with optional delay phase, so
 * CalculateFilter00 reruns every stage after a change. UpdatePolyLine0 turns the totals picked by
 * Format and the Show flags into curve points, and UpdateFilterPoints then places the active
 * channel's markers. Edits are written into the shared globaldevicedata, recomputed in that order
 * and reported through the BodeplotNotify delegate. A temperature box converts delay values and
 * writes them and the temperature to the device.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Shapes;
using DSP;
using System.Globalization;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for Bodeplot.xaml
    /// </summary>
    public partial class Bodeplot : UserControl
    {
        /// <summary>
        /// There are 31 marker ellipses, one per graphic EQ band; formats with fewer bands hide the
        /// markers they do not use.
        /// </summary>
        private const int NROFFILTERPOINTS = 31;
        private const int NROFSINGLECURVES = 31;

        /// <summary>
        /// CLR event wrapper over the routed BodeplotEvent, so handlers can be attached under the
        /// name Parameter.
        /// </summary>
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(BodeplotEvent, value); }
            remove { RemoveHandler(BodeplotEvent, value); }
        }

        /// <summary>
        /// Registered with bubbling routing, so parent elements can handle it as it travels up the
        /// element tree.
        /// </summary>
        public static RoutedEvent BodeplotEvent =
            EventManager.RegisterRoutedEvent(
                "Bodeplot",
                RoutingStrategy.Bubble,
                typeof(RoutedEventHandler),
                typeof(Bodeplot));

        /// <summary>
        /// Raises BodeplotEvent with the custom args type; the event then bubbles from this control
        /// upward.
        /// </summary>
        private void RaiseEvent()
        {
            BodeplotParameterEventArgs newEventArgs = new BodeplotParameterEventArgs(Bodeplot.BodeplotEvent);
            RaiseEvent(newEventArgs);
        }

        public class BodeplotParameterEventArgs : RoutedEventArgs
        {
            public BodeplotParameterEventArgs(RoutedEvent e) : base(e) { }
        }

        /// <summary>
        /// Payload passed to BodeplotNotify. The control keeps one instance in the ni field and
        /// changes only the members a notification needs, so members such as filterpoint carry over
        /// from earlier notifications.
        /// </summary>
        public struct NotifyInfo
        {
            public NOFIFYINFO ni;
            public string tooltip;
            public int filterpoint;
            public int activechan;
            public bool b;
        }

        /// <summary>
        /// Device state shared with the rest of the application. The Show setters skip
        /// recalculation while it is null, but most other methods read it without a check.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// This code sends HIGHLIGHT on hover and unhover, FREQGAIN after a left-drag edit and
        /// QUALITY after a right-drag edit.
        /// </summary>
        public enum NOFIFYINFO { HIGHLIGHT, TOOLTIP, DND, CHANNELCHANGED, FREQGAIN, QUALITY };
        NotifyInfo ni = new NotifyInfo();
/// <summary>
/// Invoked synchronously by SendNotify; its return value is ignored.
/// </summary>
public delegate int BodeplotNotifier(NotifyInfo ni);
public BodeplotNotifier BodeplotNotify;
/// <summary>
/// Frequency in Hz of each pixel column, filled once in the constructor and used to turn a delay in
/// seconds into phase per column.
/// </summary>
double[] freq;
DATATYPE format;
/// <summary>
/// Pixels per dB. It is assigned only in the magnitude branches of UpdatePolyLine0 and read by the
/// sum curve, the single-band curve and mouse dragging, which all depend on the value from the last
/// such call.
/// </summary>
double dbscaler;
bool showmagnitude;
bool show50db;
bool showresult;
bool showsum;
bool showdelay;
bool showspeaker;
int activechan;
/// <summary>
/// Cleared while code sets the unit combo boxes, so their SelectionChanged handlers do not convert
/// or write delays.
/// </summary>
bool enable_events = true;

/// <summary>
/// Shared coefficient context sized to the canvas width; it supplies the sample rate and point
/// count used by every filter calculation.
/// </summary>
DSP.COEFF coeff = new DSP.COEFF();
/// <summary>
/// Per-band responses for the two master inputs with 10 bands each; the matching array ending in 0
/// holds each input's combined response.
/// </summary>
DSP.PIXELS[,] mastereqpixels = new DSP.PIXELS[2, 10];
DSP.PIXELS[] mastereqpixels0 = new DSP.PIXELS[2];
/// <summary>
/// Graphic EQ responses for the two master inputs, 31 bands each, with their combined totals.
/// </summary>
DSP.PIXELS[,] graphiceqpixels = new DSP.PIXELS[2, 31];
DSP.PIXELS[] graphiceqpixels0 = new DSP.PIXELS[2];
/// <summary>
/// These per-band arrays are sized for one output channel: 6 channel EQ bands, 5 line-array EQ
/// bands, and 31 crossover slots of which CalculateFilter fills slots 0 and 1.
/// </summary>
DSP.PIXELS[,] speakereqpixels = new DSP.PIXELS[1, 6];
DSP.PIXELS[] speakereqpixels0 = new DSP.PIXELS[1];
DSP.PIXELS[,] arrayeqpixels = new DSP.PIXELS[1, 5];
DSP.PIXELS[] arrayeqpixels0 = new DSP.PIXELS[1];
DSP.PIXELS[,] xoverpixels = new DSP.PIXELS[1, 31];
DSP.PIXELS[] xoverpixels0 = new DSP.PIXELS[1];
/// <summary>
/// The loaded loudspeaker response per channel. firpixels holds the device FIR response, and
/// firpixels0 the whole chain result that ends with it.
/// </summary>
DSP.PIXELS[] speakerpixels = new DSP.PIXELS[1];
DSP.PIXELS[] firpixels = new DSP.PIXELS[1];
DSP.PIXELS[] firpixels0 = new DSP.PIXELS[1];
/// <summary>
/// Used only by CalculateSum0, which resets its linM and radPh but builds the curve from local
/// sums.
/// </summary>
DSP.PIXELS sumpixel = new DSP.PIXELS(0);

/// <summary>
/// Native call. CalculateFirFilter copies its four output arrays into logM, degPh, linM and radPh,
/// and treats a nonzero result as success.
/// </summary>
[DllImport("DeviceLibrary")]
private static extern int GetFirPoints(Int64 h, int chan, ref FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);

/// <summary>
/// Pointer position and the edited parameter's value when a drag starts; drag deltas are measured
/// from dragpoint and applied to dragvalue.Y.
/// </summary>
Point dragpoint;
Point dragvalue;
/// <summary>
/// True while the pointer is directly over a marker; a drag can only start in this state.
/// </summary>
bool mouseoverfilterpoint;

        /// <summary>
        /// grab the polylines into this array, in useful channel order
        /// </summary>
Polyline[] polyline = new Polyline[1];
Ellipse[] filterpoints = new Ellipse[NROFFILTERPOINTS];
InfoTip info = new InfoTip();
/// <summary>
/// Stays -1 until the first channel highlight, so no earlier curve is restored on that first call.
/// </summary>
int prevchan = -1;
public Bodeplot()
{
InitializeComponent();
// Index i holds ellipse e(i+1). The hover and tooltip handlers take the index from the ellipse Tag
// instead, so the two must agree.
filterpoints[0] = e1;
filterpoints[10] = e11;
filterpoints[20] = e21;
filterpoints[30] = e31;
filterpoints[1] = e2;
filterpoints[11] = e12;
filterpoints[21] = e22;
filterpoints[2] = e3;
filterpoints[12] = e13;
filterpoints[22] = e23;
filterpoints[3] = e4;
filterpoints[13] = e14;
filterpoints[23] = e24;
filterpoints[4] = e5;
filterpoints[14] = e15;
filterpoints[24] = e25;
filterpoints[5] = e6;
filterpoints[15] = e16;
filterpoints[25] = e26;
filterpoints[6] = e7;
filterpoints[16] = e17;
filterpoints[26] = e27;
filterpoints[7] = e8;
filterpoints[17] = e18;
filterpoints[27] = e28;
filterpoints[8] = e9;
filterpoints[18] = e19;
filterpoints[28] = e29;
filterpoints[9] = e10;
filterpoints[19] = e20;
filterpoints[29] = e30;
// One TranslateTransform object is shared by the main curve, the single-band and sum curves and
// all markers, so the Y offset that InitializePolyLines sets on it moves all of them together.
TranslateTransform gridtranslate = new TranslateTransform(0, 0);
polyline[0] = p01;
polyline[0].RenderTransform = gridtranslate;
psingle.RenderTransform = gridtranslate;
psum.RenderTransform = gridtranslate;
// Buffers get one point per whole pixel of width, rounded; for example, 600.4 gives 600.
coeff.InitializeCoeff((int)(bodeplot.Width + 0.5));
InitializePolyLines(bodeplot.Width, bodeplot.Height);
int i, j;
for (i = 0; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].RenderTransform = gridtranslate;
filterpoints[i].ToolTip = info;
// Spreads the 31 markers evenly before any data exists. With a width of 600, j = i * 599 / 30 runs
// from 0 to 599, the last valid point index.
j = i * ((int)(bodeplot.Width - 0.5)) / 30;
Canvas.SetTop(filterpoints[i], polyline[0].Points[j].Y - 4);
Canvas.SetLeft(filterpoints[i], j - 4);
}
// globaldevicedata is still null here, so these setters only switch the axis and grid modes.
Show50db = true;
ShowMagnitude = true;
freq = new double[(int)(bodeplot.Width + 0.5)];
for (i = 0; i < freq.Length; i++)
{
freq[i] = FA.GetFreqForPoint(coeff.nrofpoints, i);
}
// Events are off so the initial combo selections do not convert or write delays.
enable_events = false;
tempunit.SelectedIndex = 0;
delayunit.SelectedIndex = 0;
enable_events = true;
}

/// <summary>
/// Returns the live speaker or FIR response arrays for the SPEAKER and FIRHEADER formats, and null
/// for every other format.
/// </summary>
public PIXELS[] GetPixels()
{
if (Format == DATATYPE.SPEAKER)
{
return speakerpixels;
}
else if (Format == DATATYPE.FIRHEADER)
{
return firpixels;
}
return null;
}

/// <summary>
/// If the curve's stroke is not a SolidColorBrush, the as cast yields null and reading Color
/// throws.
/// </summary>
public Color GetColor(int chan)
{
return (polyline[chan].Stroke as SolidColorBrush).Color;
}



        /// <summary>
        /// connect and initialize all the polylines plus pixel classes
        /// </summary>
void InitializePolyLines(double w, double h)
{
// Resizes every buffer to one point per pixel, reusing existing PIXELS objects through
// InitializePixels. The first loop covers the two master inputs and the second covers the channel
// buffers.
int newpoints = (int)(w + 0.5);
// Count taken from the main curve before it is resized. psingle and psum are trimmed or grown from
// this same count, so all three curves must already have equal lengths.
int points = polyline[0].Points.Count;
int i, j;
for (j = 0; j < 2; j++)
{
if (mastereqpixels0[j] == null)
{
mastereqpixels0[j] = new PIXELS(newpoints);
}
else
{
mastereqpixels0[j].InitializePixels(newpoints);
}
for (i = 0; i < 10; i++)
{
if (mastereqpixels[j, i] == null)
{
mastereqpixels[j, i] = new PIXELS(newpoints);
}
else
{
mastereqpixels[j, i].InitializePixels(newpoints);
}
}
if (graphiceqpixels0[j] == null)
{
graphiceqpixels0[j] = new PIXELS(newpoints);
}
else
{
graphiceqpixels0[j].InitializePixels(newpoints);
}
for (i = 0; i < 31; i++)
{
if (graphiceqpixels[j, i] == null)
{
graphiceqpixels[j, i] = new PIXELS(newpoints);
}
else
{
graphiceqpixels[j, i].InitializePixels(newpoints);
}
}
}
for (j = 0; j < 1; j++)
{
if (points > newpoints)
{
for (i = points - 1; i >= newpoints; i--)
{
polyline[j].Points.RemoveAt(i);
}
}
else if (points < newpoints)
{
for (i = points; i < newpoints; i++)
{
polyline[j].Points.Add(new Point());
}
}
if (arrayeqpixels0[j] == null)
{
arrayeqpixels0[j] = new PIXELS(newpoints);
}
else
{
arrayeqpixels0[j].InitializePixels(newpoints);
}
for (i = 0; i < 5; i++)
{
if (arrayeqpixels[j, i] == null)
{
arrayeqpixels[j, i] = new PIXELS(newpoints);
}
else
{
arrayeqpixels[j, i].InitializePixels(newpoints);
}
}
if (speakereqpixels0[j] == null)
{
speakereqpixels0[j] = new PIXELS(newpoints);
}
else
{
speakereqpixels0[j].InitializePixels(newpoints);
}
for (i = 0; i < 6; i++)
{
if (speakereqpixels[j, i] == null)
{
speakereqpixels[j, i] = new PIXELS(newpoints);
}
else
{
speakereqpixels[j, i].InitializePixels(newpoints);
}
}
if (xoverpixels0[j] == null)
{
xoverpixels0[j] = new PIXELS(newpoints);
}
else
{
xoverpixels0[j].InitializePixels(newpoints);
}
for (i = 0; i < 31; i++)
{
if (xoverpixels[j, i] == null)
{
xoverpixels[j, i] = new PIXELS(newpoints);
}
else
{
xoverpixels[j, i].InitializePixels(newpoints);
}
}
// Speaker and FIR buffers are replaced rather than reinitialized, so any loaded speaker response
// or read FIR response is dropped on each call.
speakerpixels[j] = new PIXELS(newpoints);
firpixels0[j] = new PIXELS(newpoints);
firpixels[j] = new PIXELS(newpoints);
sumpixel.InitializePixels(newpoints);
}
if (points > newpoints)
{
for (i = points - 1; i >= newpoints; i--)
{
psingle.Points.RemoveAt(i);
psum.Points.RemoveAt(i);
}
}
else if (points < newpoints)
{
for (i = points; i < newpoints; i++)
{
psingle.Points.Add(new Point());
psum.Points.Add(new Point());
}
}
// Because this is the shared transform from the constructor, setting Y to half the height moves
// curve value 0 to mid-height for curves and markers alike.
TranslateTransform t = psingle.RenderTransform as TranslateTransform;
t.Y = h / 2;
t = psum.RenderTransform as TranslateTransform;
t.Y = h / 2;
}


/// <summary>
/// Switches between magnitude and phase views. The axis and grid get the inverse flag, and curves
/// and markers are redrawn once device data exists.
/// </summary>
public bool ShowMagnitude
{
get { return showmagnitude; }
set
{
showmagnitude = value;
YAxis.Phase = !showmagnitude;
grid.Phase = !showmagnitude;
if (globaldevicedata != null)
{
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
}
}
}

/// <summary>
/// True selects Height/50 pixels per dB; false selects the 25 dB span at twice that scale. The
/// scale itself is recomputed in UpdatePolyLine0.
/// </summary>
public bool Show50db
{
get { return show50db; }
set
{
show50db = value;
if (globaldevicedata != null)
{
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
}
YAxis.SmallRange = !show50db;
}
}

/// <summary>
/// When set, the per-channel formats draw the full chain ending at the FIR instead of the selected
/// stage's total.
/// </summary>
public bool ShowResult
{
get { return showresult; }
set
{
showresult = value;
if (globaldevicedata != null)
{
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
}
}
}

/// <summary>
/// Shows the summed curve and dims the channel curves to 0.3 opacity so the sum stands out; hiding
/// it restores full opacity.
/// </summary>
public bool ShowSum
{
get { return showsum; }
set
{
showsum = value;
if (showsum)
{
CalculateSum0(ref psum);
psum.Visibility = Visibility.Visible;
for (int i = 0; i < 1; i++)
{
polyline[i].Opacity = 0.3;
}
}
else
{
psum.Visibility = Visibility.Hidden;
for (int i = 0; i < 1; i++)
{
polyline[i].Opacity = 1;
}
}
}
}

/// <summary>
/// Adds the loaded speaker response to the drawn curves and the sum. Unlike some other setters, it
/// does not check globaldevicedata for null.
/// </summary>
public bool ShowSpeaker
{
get { return showspeaker; }
set
{
showspeaker = value;
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
}
}

/// <summary>
/// Delay phase is folded in while stage totals are built, so toggling it reruns every stage through
/// CalculateFilter00 with MASTERDELAY before redrawing.
/// </summary>
public bool ShowDelay
{
get { return showdelay; }
set
{
showdelay = value;
for (int i = 0; i < 1; i++)
{
CalculateFilter00(DATATYPE.MASTERDELAY, i);
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
}
}

public double GetSampleRate()
{
return coeff.samplerate;
}



/// <summary>
/// Recomputes one band eq of input or channel c from its filter parameters into the per-band
/// buffer; delay types have no band response and are ignored.
/// </summary>
public void CalculateFilter(DATATYPE dt, int c, int eq)
{
switch (dt)
{
case DATATYPE.MASTEREQ:
mastereqpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.mastereqarray[c, eq].filter);
break;
case DATATYPE.GRAPHICEQ:
graphiceqpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.graphicseqarray[c, eq].filter);
break;
case DATATYPE.LINEARRAYEQ:
arrayeqpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.linearrayeqarray[c, eq].filter);
break;
case DATATYPE.CHANNELEQ:
speakereqpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.channeleqarray[c, eq].filter);
break;
case DATATYPE.MXOVER:
switch (eq)
{
// Crossover slot 0 combines filter1 and filter2 into one response, and slot 1 combines filter3 and
// filter4, using CalculateFilter followed by AddFilter.
case 0:
xoverpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.xoverarray[c].filter1);
xoverpixels[c, eq].AddFilter(ref coeff, ref globaldevicedata.xoverarray[c].filter2);
break;
case 1:
xoverpixels[c, eq].CalculateFilter(ref coeff, ref globaldevicedata.xoverarray[c].filter3);
xoverpixels[c, eq].AddFilter(ref coeff, ref globaldevicedata.xoverarray[c].filter4);
break;
default:
break;
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
default:
break;
}
}

/// <summary>
/// Builds stage dt's total for channel c by multiplying linear magnitudes and adding dB and phase
/// values, which matches multiplying complex responses. Every stage after the master stages first
/// copies the previous stage's total in through an Include helper, so earlier stages must already
/// be current.
/// </summary>
public void CalculateFilter0(DATATYPE dt, int c)
{
int i, j;
float dtemp;
int k, l;
float dtemp2;
int p, m;
float dtemp3;
switch (dt)
{
case DATATYPE.MASTEREQ:
for (i = 0; i < mastereqpixels0[c].logM.Count; i++)
{
mastereqpixels0[c].logM[i] = mastereqpixels0[c].radPh[i] = mastereqpixels0[c].degPh[i] = 0;
mastereqpixels0[c].linM[i] = 1;
for (j = 0; j < 10; j++)
{
// For example, two bands of +6 dB with 0.5 and 1 radian give logM 12, linM about 3.98 and radPh
// 1.5.
mastereqpixels0[c].linM[i] *= mastereqpixels[c, j].linM[i];
mastereqpixels0[c].radPh[i] += mastereqpixels[c, j].radPh[i];
mastereqpixels0[c].logM[i] += mastereqpixels[c, j].logM[i];
mastereqpixels0[c].degPh[i] += mastereqpixels[c, j].degPh[i];
}
}
break;
case DATATYPE.GRAPHICEQ:
for (i = 0; i < graphiceqpixels0[c].logM.Count; i++)
{
graphiceqpixels0[c].logM[i] = graphiceqpixels0[c].radPh[i] = graphiceqpixels0[c].degPh[i] = 0;
graphiceqpixels0[c].linM[i] = 1;
for (j = 0; j < 31; j++)
{
graphiceqpixels0[c].linM[i] *= graphiceqpixels[c, j].linM[i];
graphiceqpixels0[c].radPh[i] += graphiceqpixels[c, j].radPh[i];
graphiceqpixels0[c].logM[i] += graphiceqpixels[c, j].logM[i];
graphiceqpixels0[c].degPh[i] += graphiceqpixels[c, j].degPh[i];
}
}
break;
case DATATYPE.LINEARRAYEQ:
// The input combination sets every field of arrayeqpixels0, so the loop below can multiply and add
// onto it without a reset.
IncludeInputValues0(ref arrayeqpixels0[c], c);
for (i = 0; i < arrayeqpixels0[c].logM.Count; i++)
{
for (j = 0; j < 5; j++)
{
arrayeqpixels0[c].linM[i] *= arrayeqpixels[c, j].linM[i];
arrayeqpixels0[c].radPh[i] += arrayeqpixels[c, j].radPh[i];
arrayeqpixels0[c].logM[i] += arrayeqpixels[c, j].logM[i];
arrayeqpixels0[c].degPh[i] += arrayeqpixels[c, j].degPh[i];
}
}
if (showdelay && !globaldevicedata.linearraydelay[c].bypass)
{
dtemp = Delay.DelayInSec(globaldevicedata.linearraydelay[c].delayvalue, globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);
for (i = 0; i < arrayeqpixels0[c].linM.Count; i++)
{
// Delay adds a linear phase lag of 360 * f * t degrees reduced by whole turns; for example, 1000
// Hz and 1.25 ms give 450, which is subtracted as 90 degrees.
arrayeqpixels0[c].radPh[i] -= freq[i] * 2 * Math.PI * dtemp % (2 * Math.PI);
arrayeqpixels0[c].degPh[i] -= freq[i] * 360 * dtemp % 360;
}
}
break;
case DATATYPE.CHANNELEQ:
IncludeArrayEq0(ref speakereqpixels0[c], c);
for (i = 0; i < speakereqpixels0[c].logM.Count; i++)
{
for (k = 0; k < 6; k++)
{
speakereqpixels0[c].linM[i] *= speakereqpixels[c, k].linM[i];
speakereqpixels0[c].radPh[i] += speakereqpixels[c, k].radPh[i];
speakereqpixels0[c].logM[i] += speakereqpixels[c, k].logM[i];
speakereqpixels0[c].degPh[i] += speakereqpixels[c, k].degPh[i];
}
}
break;
case DATATYPE.MXOVER:
IncludeSpeakerEq0(ref xoverpixels0[c], c);
for (i = 0; i < xoverpixels0[c].logM.Count; i++)
{
for (k = 0; k < 2; k++)
{
xoverpixels0[c].linM[i] *= xoverpixels[c, k].linM[i];
xoverpixels0[c].radPh[i] += xoverpixels[c, k].radPh[i];
xoverpixels0[c].logM[i] += xoverpixels[c, k].logM[i];
xoverpixels0[c].degPh[i] += xoverpixels[c, k].degPh[i];
}
// The trim is applied both as a linear factor and as a dB offset, so linM and logM stay
// consistent; it is added once per pixel after both crossover slots.
xoverpixels0[c].linM[i] *= Math.Pow(10, globaldevicedata.xoverarray[c].xoverex.trim / 20);
xoverpixels0[c].logM[i] += globaldevicedata.xoverarray[c].xoverex.trim;
}
// An inversion flag of 1 shifts the phase by half a turn at every pixel and leaves the magnitude
// untouched.
if (globaldevicedata.xoverarray[c].xoverex.inv == 1)
{
for (l = 0; l < xoverpixels0[c].logM.Count; l++)
{
xoverpixels0[c].degPh[l] -= 180;
xoverpixels0[c].radPh[l] -= Math.PI;
}
}
if (showdelay && !globaldevicedata.xoverarray[c].xoverex.delay.bypass)
{
dtemp2 = Delay.DelayInSec(globaldevicedata.xoverarray[c].xoverex.delay.delayvalue, globaldevicedata.xoverarray[c].xoverex.delay.unit, globaldevicedata.delaytemp);
for (i = 0; i < xoverpixels0[c].linM.Count; i++)
{
xoverpixels0[c].radPh[i] -= freq[i] * 2 * Math.PI * dtemp2 % (2 * Math.PI);
xoverpixels0[c].degPh[i] -= freq[i] * 360 * dtemp2 % 360;
}
}
break;
case DATATYPE.FIRHEADER:
// The FIR stage starts from the crossover total and adds the device FIR response. Its result in
// firpixels0 is the chain that ShowResult and the sum curve use.
IncludeXOver0(ref firpixels0[c], c);
for (p = 0; p < firpixels0[c].logM.Count; p++)
{
firpixels0[c].linM[p] *= firpixels[c].linM[p];
firpixels0[c].radPh[p] += firpixels[c].radPh[p];
firpixels0[c].logM[p] += firpixels[c].logM[p];
firpixels0[c].degPh[p] += firpixels[c].degPh[p];
}
if (showdelay && !globaldevicedata.channeldelay[c].bypass)
{
dtemp3 = Delay.DelayInSec(globaldevicedata.channeldelay[c].delayvalue, globaldevicedata.channeldelay[c].unit, globaldevicedata.delaytemp);
for (m = 0; m < firpixels0[c].linM.Count; m++)
{
firpixels0[c].radPh[m] -= freq[m] * 2 * Math.PI * dtemp3 % (2 * Math.PI);
firpixels0[c].degPh[m] -= freq[m] * 360 * dtemp3 % 360;
}
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
case DATATYPE.SPEAKER:
break;
default:
break;
}
}

/// <summary>
/// Propagates a change at stage dt by rebuilding every later stage in chain order. For delay types,
/// the stage that applies the delay is rebuilt as well; for example, LINEARRAYDELAY rebuilds
/// LINEARRAYEQ and everything after it. The master cases work on channel index 0 and ignore c.
/// </summary>
public void CalculateFilter00(DATATYPE dt, int c)
{
switch (dt)
{
case DATATYPE.MASTEREQ:
case DATATYPE.GRAPHICEQ:
for (int i = 0; i < 1; i++)
{
CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
CalculateFilter0(DATATYPE.CHANNELEQ, i);
CalculateFilter0(DATATYPE.MXOVER, i);
CalculateFilter0(DATATYPE.FIRHEADER, i);
}
break;
case DATATYPE.MASTERDELAY:
for (int i = 0; i < 1; i++)
{
CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
CalculateFilter0(DATATYPE.CHANNELEQ, i);
CalculateFilter0(DATATYPE.MXOVER, i);
CalculateFilter0(DATATYPE.FIRHEADER, i);
}
break;
case DATATYPE.LINEARRAYEQ:
CalculateFilter0(DATATYPE.CHANNELEQ, c);
CalculateFilter0(DATATYPE.MXOVER, c);
CalculateFilter0(DATATYPE.FIRHEADER, c);
break;
case DATATYPE.LINEARRAYDELAY:
CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
CalculateFilter0(DATATYPE.CHANNELEQ, c);
CalculateFilter0(DATATYPE.MXOVER, c);
CalculateFilter0(DATATYPE.FIRHEADER, c);
break;
case DATATYPE.CHANNELEQ:
CalculateFilter0(DATATYPE.MXOVER, c);
CalculateFilter0(DATATYPE.FIRHEADER, c);
break;
case DATATYPE.CHANNELDELAY:
CalculateFilter0(DATATYPE.CHANNELEQ, c);
CalculateFilter0(DATATYPE.MXOVER, c);
CalculateFilter0(DATATYPE.FIRHEADER, c);
break;
case DATATYPE.MXOVER:
CalculateFilter0(DATATYPE.FIRHEADER, c);
break;
case DATATYPE.MDYNAMICS:
break;
case DATATYPE.FIRHEADER:
break;
case DATATYPE.FIRDATA:
break;
case DATATYPE.MREQUEST:
break;
case DATATYPE.MROUTING:
break;
case DATATYPE.GRAPHICEQ_QUAL:
break;
case DATATYPE.GRAPHICEQ_TYPE:
break;
case DATATYPE.GRAPHICEQ_BYPASS:
break;
case DATATYPE.GRAPHICEQ_GAIN:
break;
case DATATYPE.SPEAKER:
break;
default:
break;
}
}

/// <summary>
/// Draws the sum of the unmuted channels. Each channel's full chain response, optionally times the
/// speaker response, is added as a complex number, and the curve shows 10 * log10 of the summed
/// power or its angle. The loop covers channel 0 only. If every channel is muted, the power is 0
/// and Log10 yields negative infinity.
/// </summary>
private void CalculateSum0(ref Polyline p)
{
int i, j;
Point point;
double cosphase, tempreal, tempimg;
double linM, radPh;
for (i = 0; i < sumpixel.linM.Count; i++)
{
// Only these two fields of sumpixel are reset; the curve is built from the local sums.
sumpixel.linM[i] = 1;
sumpixel.radPh[i] = 0;
}
for (i = 0; i < sumpixel.linM.Count; i++)
{
point = p.Points[i];
tempreal = tempimg = 0;
for (j = 0; j < 1; j++)
{
if (globaldevicedata.mute[j] == 0)
{
radPh = firpixels0[j].radPh[i];
linM = firpixels0[j].linM[i];
if (showspeaker)
{
// Speaker level is scaled by the speaker count and the Grille factor; for example, 2 speakers at
// Grille 1 add about 6 dB.
linM *= speakerpixels[j].linM[i] * globaldevicedata.nrofspk[j] * globaldevicedata.Grille[j];
radPh += speakerpixels[j].radPh[i];
}
cosphase = Math.Cos(radPh);
tempreal += cosphase * linM;
tempimg += (Math.Sin(radPh) * linM);
}
}
point.X = i;
if (showmagnitude)
{
point.Y = dbscaler * 10 * Math.Log10(tempreal * tempreal + tempimg * tempimg);
}
else
{
// Degrees are scaled by 230/360 pixels each, so 180 degrees lies 115 pixels from the middle.
point.Y = 230.0 / 360 * Math.Atan2(tempimg, tempreal) * 360 / (2 * Math.PI);
}
p.Points[i] = point;
}
}

/// <summary>
/// Reads the channel's FIR parameters from the device into firparameter[chan].
/// </summary>
void GetFirCoeff(int chan)
{
DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.FIR, chan, 0, ref globaldevicedata.firparameter[chan]);
}

/// <summary>
/// Fills firpixels[chan] for the first w points: unity gain and zero phase when bypassed, otherwise
/// the native FIR response. Without a device handle, or when the native call returns 0 or throws,
/// the previous values stay.
/// </summary>
public void CalculateFirFilter(int w, int chan, bool bypass)
{
if (bypass)
{
for (int i = 0; i < w; i++)
{
firpixels[chan].linM[i] = 1;
firpixels[chan].radPh[i] = 0;
firpixels[chan].logM[i] = 0;
firpixels[chan].degPh[i] = 0;
}
}
else if (globaldevicedata.hdev != 0)
{
double[] ldouble = new double[w];
double[] pdouble = new double[w];
double[] ddouble = new double[w];
double[] rdouble = new double[w];
for (int i = 0; i < w; i++)
ddouble[i] = 1;
try
{
if (GetFirPoints(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan].firheader, w, ldouble, pdouble, ddouble, rdouble) != 0)
{
for (int i = 0; i < w; i++)
{
firpixels[chan].linM[i] = ddouble[i];
firpixels[chan].radPh[i] = rdouble[i];
firpixels[chan].logM[i] = ldouble[i];
firpixels[chan].degPh[i] = pdouble[i];
}
// Parameters are read back only after a successful response calculation.
GetFirCoeff(chan);
}
}
catch (Exception)
{
}
ddouble = null;
rdouble = null;
ldouble = null;
pdouble = null;
}
}

/// <summary>
/// Loads a text file whose bytes are masked with a running XOR key, putting the measured speaker
/// response into speakerpixels[chan] and the header values into globaldevicedata. Returns 0 if
/// anything throws and 1 otherwise, including when no file is found in either folder.
/// </summary>
public int LoadSpeakerFile(int chan, string file)
{
try
{    
string path = System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
// The Temp folder beside the executable is searched first, then the executable's own folder.
string path2 = path + "\\" + "Temp\\" + file;
FileInfo fileinfo = new FileInfo(path2);
if (!fileinfo.Exists)
{
path2 = path + "\\" + file;
fileinfo = new FileInfo(path2);
}
if (fileinfo.Exists)
{
FileStream fs = fileinfo.OpenRead();
byte[] content = new byte[fileinfo.Length];
fs.Read(content, 0, content.Length);
fs.Close();

// Each byte is XORed with a key that is advanced as (key * lo + hi) & 0xff before use, so running
// the same sequence again restores the text.
int key = 107;
int lo = Convert.ToByte('M');
int hi = Convert.ToInt32('A');
for (int i = 0; i < content.Length; i++)
{
key = ((key * lo) + hi) & 0xff;
content[i] ^= Convert.ToByte(key);
}

Encoding enc = Encoding.ASCII;
string str = enc.GetString(content);
// Lines containing a colon are header fields. Other lines are data rows of four space-separated
// words, whose second to fourth words are frequency, level and phase.
string[] linesfromfile = str.Split('\n');
char[] delimiterChars = {' '};
int entries = 0;
foreach (string s in linesfromfile)
{
if (!s.Contains(':'))
{
string[] words = s.Split(delimiterChars, StringSplitOptions.RemoveEmptyEntries);
if (words.Length == 4)
{
double F, Db, Ph;
F = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
// Levels in the file are 100 dB higher than the values used.
Db = Convert.ToDouble(words[2], CultureInfo.InvariantCulture) - 100;
Ph = Convert.ToDouble(words[3], CultureInfo.InvariantCulture);
int w;
int p;
w = (int)bodeplot.Width;
p = DSP.FA.GetPointForFreq(w, F);
// Grille = (grille-to-microphone + acoustic-center-to-grille) / (1 + acoustic-center-to-grille),
// recomputed on every row from the header values read so far; for example, 2 and 0.5 give 2.5 /
// 1.5, about 1.67.
globaldevicedata.Grille[chan] = (globaldevicedata.GrilleToMicrophone[chan] + globaldevicedata.AcousticCenterToGrille[chan]) / (1 + globaldevicedata.AcousticCenterToGrille[chan]);
// Pixels from the last filled index up to p take this row's values, so rows must come in rising
// frequency. With rows at pixels 10 and 25, pixels 0 to 9 take the first row and 10 to 25 the
// second; pixels after the last row keep their old values.
for (; entries < p; entries++)
{
speakerpixels[chan].linM[entries] = Math.Pow(10, Db / 20);
speakerpixels[chan].radPh[entries] = 2 * Math.PI * Ph / 360;
speakerpixels[chan].logM[entries] = Db;
speakerpixels[chan].degPh[entries] = Ph;
}
speakerpixels[chan].linM[p] = Math.Pow(10, Db / 20);
speakerpixels[chan].radPh[p] = 2 * Math.PI * Ph / 360;
speakerpixels[chan].logM[p] = Db;
speakerpixels[chan].degPh[p] = Ph;
}
}
else
{
char[] delimiterChars1 = {':', '\r', '\n'};
// A header with nothing after the colon leaves one element, so reading wordsy[1] throws and the
// method returns 0.
string[] wordsy = s.Split(delimiterChars1, StringSplitOptions.RemoveEmptyEntries);
if (wordsy[0] == "Model")
{
globaldevicedata.model[chan] = wordsy[1];
}
else if (wordsy[0] == "grille to microphone[m]")
{
globaldevicedata.GrilleToMicrophone[chan] = Convert.ToDouble(wordsy[1], CultureInfo.InvariantCulture);
}
else if (wordsy[0] == "acoustic center to grille[m]")
{
try
{
globaldevicedata.AcousticCenterToGrille[chan] = Convert.ToDouble(wordsy[1], CultureInfo.InvariantCulture);
}
catch (FormatException)
{
// A non-numeric acoustic center distance counts as 0 instead of failing the load.
globaldevicedata.AcousticCenterToGrille[chan] = 0;
}
}
}
}
// The stored speaker string is the file name and the speaker count joined by a comma.
globaldevicedata.speaker[chan] = file + "," + globaldevicedata.nrofspk[chan].ToString();
UpdatePolyLine0(chan);
}
}
catch (Exception)
{
return 0;
}
return 1;
}

/// <summary>
/// Resets the response to unity and zero phase, and the distances to values for which Grille is 1,
/// since (1 + 0) / (1 + 0) = 1; then redraws. Always returns 1.
/// </summary>
public int ClearSpeaker(int chan)
{
for (int i = 0; i < speakerpixels[chan].linM.Count; i++)
{
speakerpixels[chan].linM[i] = 1;
speakerpixels[chan].logM[i] = 0;
speakerpixels[chan].degPh[i] = 0;
speakerpixels[chan].radPh[i] = 0;
}
globaldevicedata.GrilleToMicrophone[chan] = 1;
globaldevicedata.AcousticCenterToGrille[chan] = 0;
globaldevicedata.Grille[chan] = 1;
UpdatePolyLine0(chan);
return 1;
}

/// <summary>
/// Seeds pixels with the input that channel c receives, combining each routed master's EQ and
/// graphic EQ totals and, when shown, its master delay phase.
/// </summary>
private void IncludeInputValues0(ref PIXELS pixels, int c)
{
float pegel0 = Delay.DelayInSec(globaldevicedata.masterdelay[0].delayvalue, globaldevicedata.masterdelay[0].unit, globaldevicedata.delaytemp);
float pegel1 = Delay.DelayInSec(globaldevicedata.masterdelay[1].delayvalue, globaldevicedata.masterdelay[1].unit, globaldevicedata.delaytemp);
// Bits 0xC0 of the routing flags select the inputs. 0xC0 means both masters, 0x80 master 0 only,
// and 0x40 master 1 only. With neither bit set, pixels is reset to unity gain and zero phase.
if ((((globaldevicedata.routing[c].flags) & 0xC0) == 0xC0))
{
// both mastereqs
for (int i = 0; i < pixels.linM.Count; i++)
{
// add mastereq
double pegel0x = 1.0;
double phase0 = 0.0;
double pegel1x = 1.0;
double phase1 = 0.0;
pegel0x *= mastereqpixels0[0].linM[i] * graphiceqpixels0[0].linM[i];
phase0 += mastereqpixels0[0].radPh[i] + graphiceqpixels0[0].radPh[i];
if (showdelay && !globaldevicedata.masterdelay[0].bypass)
{
phase0 -= freq[i] * 2 * Math.PI * pegel0 % (2 * Math.PI);
}
pegel1x *= mastereqpixels0[1].linM[i] * graphiceqpixels0[1].linM[i];
phase1 += mastereqpixels0[1].radPh[i] + graphiceqpixels0[1].radPh[i];
if (showdelay && !globaldevicedata.masterdelay[1].bypass)
{
phase1 -= freq[i] * 2 * Math.PI * pegel1 % (2 * Math.PI);
}
// The two inputs are summed as complex numbers. Two unity paths in phase give linM 2 and logM
// 6.02, while opposite phases give linM 0 and logM negative infinity.
double tempreal = Math.Cos(phase0) * pegel0x + Math.Cos(phase1) * pegel1x;
double tempimg = Math.Sin(phase0) * pegel0x + Math.Sin(phase1) * pegel1x;
pixels.linM[i] = Math.Sqrt(tempreal * tempreal + tempimg * tempimg);
// Here logM and degPh are derived from the summed value, whereas the single-input branches add the
// inputs' own dB and degree values.
pixels.logM[i] = 20 * Math.Log10(pixels.linM[i]);
pixels.radPh[i] = Math.Atan2(tempimg, tempreal);
pixels.degPh[i] = pixels.radPh[i] * 360 / (2 * Math.PI);
}
}
else
{
// use master 0 only
if ((((globaldevicedata.routing[c].flags) & 0xC0) == 0x80))
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.logM[i] = 0;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
pixels.linM[i] *= mastereqpixels0[0].linM[i] * graphiceqpixels0[0].linM[i];
pixels.logM[i] += mastereqpixels0[0].logM[i] + graphiceqpixels0[0].logM[i];
pixels.radPh[i] += mastereqpixels0[0].radPh[i] + graphiceqpixels0[0].radPh[i];
pixels.degPh[i] += mastereqpixels0[0].degPh[i] + graphiceqpixels0[0].degPh[i];
}
if (showdelay && !globaldevicedata.masterdelay[0].bypass)
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.degPh[i] -= freq[i] * 360 * pegel0 % 360;
pixels.radPh[i] -= freq[i] * 2 * Math.PI * pegel0 % (2 * Math.PI);
}
}
}
// use master 1 only
else if ((((globaldevicedata.routing[c].flags) & 0xC0) == 0x40))
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.logM[i] = 0;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
pixels.linM[i] *= mastereqpixels0[1].linM[i] * graphiceqpixels0[1].linM[i];
pixels.logM[i] += mastereqpixels0[1].logM[i] + graphiceqpixels0[1].logM[i];
pixels.radPh[i] += mastereqpixels0[1].radPh[i] + graphiceqpixels0[1].radPh[i];
pixels.degPh[i] += mastereqpixels0[1].degPh[i] + graphiceqpixels0[1].degPh[i];
}
if (showdelay && !globaldevicedata.masterdelay[1].bypass)
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.degPh[i] -= freq[i] * 360 * pegel1 % 360;
pixels.radPh[i] -= freq[i] * 2 * Math.PI * pegel1 % (2 * Math.PI);
}
}
}
else
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.logM[i] = 0;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
}
}
}
}

/// <summary>
/// Copies the line-array total of channel c into pixels, making it the starting point of the
/// channel EQ stage.
/// </summary>
private void IncludeArrayEq0(ref PIXELS pixels, int c)
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
pixels.logM[i] = 0;
pixels.linM[i] *= arrayeqpixels0[c].linM[i];
pixels.logM[i] += arrayeqpixels0[c].logM[i];
pixels.radPh[i] += arrayeqpixels0[c].radPh[i];
pixels.degPh[i] += arrayeqpixels0[c].degPh[i];
}
}

/// <summary>
/// Copies the channel EQ total into pixels as the starting point of the crossover stage.
/// </summary>
private void IncludeSpeakerEq0(ref PIXELS pixels, int c)
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
pixels.logM[i] = 0;
pixels.linM[i] *= speakereqpixels0[c].linM[i];
pixels.logM[i] += speakereqpixels0[c].logM[i];
pixels.radPh[i] += speakereqpixels0[c].radPh[i];
pixels.degPh[i] += speakereqpixels0[c].degPh[i];
}
}

/// <summary>
/// Copies the crossover total into pixels as the starting point of the FIR stage.
/// </summary>
private void IncludeXOver0(ref PIXELS pixels, int c)
{
for (int i = 0; i < pixels.linM.Count; i++)
{
pixels.linM[i] = 1;
pixels.radPh[i] = 0;
pixels.degPh[i] = 0;
pixels.logM[i] = 0;
pixels.linM[i] *= xoverpixels0[c].linM[i];
pixels.logM[i] += xoverpixels0[c].logM[i];
pixels.radPh[i] += xoverpixels0[c].radPh[i];
pixels.degPh[i] += xoverpixels0[c].degPh[i];
}
}

/// <summary>
/// Shows or hides marker i and places it on the active channel's curve at the frequency's column.
/// In the FIR view, marker 0 is hidden when the header type is 0 and marker 1 when it is 1.
/// </summary>
private void MoveFilterPoint(int i, bool bypass, float f)
{
if (bypass)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
else
{
if (format == DATATYPE.FIRHEADER)
{
if (i == 0 && globaldevicedata.firparameter[activechan].firheader.type == 0)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
else if (i == 1 && globaldevicedata.firparameter[activechan].firheader.type == 1)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
else
{
filterpoints[i].Visibility = Visibility.Visible;
}
}
else
{
filterpoints[i].Visibility = Visibility.Visible;
}
// Frequency is mapped to a column and rounded to the nearest pixel; a negative column leaves the
// marker where it was.
int x = (int)(FA.GetPointForFreq2(coeff.nrofpoints, f) + 0.5);
if (x >= 0)
{
double y;
Point p = polyline[activechan].Points[x];
y = p.Y;
// A zero magnitude puts the curve point at negative infinity, so the marker is parked at a finite
// -1000 instead.
if (polyline[activechan].Points[x].Y == Double.NegativeInfinity)
y = -1000;
Canvas.SetTop(filterpoints[i], y - 4);
Canvas.SetLeft(filterpoints[i], x - 4);
}
}
}

/// <summary>
/// Master and graphic views show curves for inputs below 2. Channel formats hide a channel whose
/// mute flag is 1, and the speaker view always shows the curve.
/// </summary>
private void ReflectMuteOnPolyline(int c)
{
switch (format)
{
case DATATYPE.MASTEREQ:
if (c < 2)
{
polyline[c].Visibility = Visibility.Visible;
}
else
{
polyline[c].Visibility = Visibility.Hidden;
}
break;
case DATATYPE.GRAPHICEQ:
if (c < 2)
{
polyline[c].Visibility = Visibility.Visible;
}
else
{
polyline[c].Visibility = Visibility.Hidden;
}
break;
case DATATYPE.LINEARRAYEQ:
if (globaldevicedata.mute[c] == 1)
{
polyline[c].Visibility = Visibility.Hidden;
}
else
{
polyline[c].Visibility = Visibility.Visible;
}
break;
case DATATYPE.CHANNELEQ:
if (globaldevicedata.mute[c] == 1)
{
polyline[c].Visibility = Visibility.Hidden;
}
else
{
polyline[c].Visibility = Visibility.Visible;
}
break;
case DATATYPE.MXOVER:
if (globaldevicedata.mute[c] == 1)
{
polyline[c].Visibility = Visibility.Hidden;
}
else
{
polyline[c].Visibility = Visibility.Visible;
}
break;
case DATATYPE.FIRHEADER:
if (globaldevicedata.mute[c] == 1)
{
polyline[c].Visibility = Visibility.Hidden;
}
else
{
polyline[c].Visibility = Visibility.Visible;
}
break;
case DATATYPE.SPEAKER:
polyline[c].Visibility = Visibility.Visible;
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
}

/// <summary>
/// Refreshes curve visibility and the markers. The phase view hides all markers.
/// </summary>
private void UpdateFilterPoints(int c)
{
ReflectMuteOnPolyline(c);
bool audible = true;
int i;
if (!showmagnitude)
{
for (i = 0; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
return;
}
// Master and graphic views hide the sum and restore full opacity even while ShowSum is on;
// ChangeFormat shows the sum again for the channel formats.
if (showsum)
{
if (format == DATATYPE.MASTEREQ || format == DATATYPE.GRAPHICEQ)
{
psum.Visibility = Visibility.Hidden;
for (i = 0; i < polyline.Length; i++)
{
polyline[i].Opacity = 1;
}
}
}
// Markers belong to the active channel only, so updates for other channels stop after the
// visibility step.
if (activechan != c) return;
switch (format)
{
case DATATYPE.MASTEREQ:
// Only inputs 0 and 1 have master and graphic EQ bands.
if (activechan >= 2) return;
for (i = 0; i < NROFFILTERPOINTS; i++)
{
if (i < 10)
{
MoveFilterPoint(i, globaldevicedata.mastereqarray[activechan, i].eq.bypass, globaldevicedata.mastereqarray[activechan, i].eq.freq);
}
else
{
filterpoints[i].Visibility = Visibility.Hidden;
}
}
break;
case DATATYPE.GRAPHICEQ:
if (activechan >= 2) return;
for (i = 0; i < 31; i++)
{
MoveFilterPoint(i, globaldevicedata.graphicseqarray[activechan, i].eq.bypass, globaldevicedata.graphicseqarray[activechan, i].eq.freq);
}
break;
case DATATYPE.LINEARRAYEQ:
for (i = 0; i < NROFFILTERPOINTS; i++)
{
if (i < 5)
{
// A band marker is hidden when the band is bypassed or the channel is muted.
audible = !globaldevicedata.linearrayeqarray[activechan, i].eq.bypass && (globaldevicedata.mute[activechan] == 0);
MoveFilterPoint(i, !audible, globaldevicedata.linearrayeqarray[activechan, i].eq.freq);
}
else
{
filterpoints[i].Visibility = Visibility.Hidden;
}
}
break;
case DATATYPE.CHANNELEQ:
for (i = 0; i < NROFFILTERPOINTS; i++)
{
if (i < 6)
{
audible = !globaldevicedata.channeleqarray[activechan, i].eq.bypass && (globaldevicedata.mute[activechan] == 0);
MoveFilterPoint(i, !audible, globaldevicedata.channeleqarray[activechan, i].eq.freq);
}
else
{
filterpoints[i].Visibility = Visibility.Hidden;
}
}
break;
case DATATYPE.MXOVER:
// The crossover and FIR views use marker 0 for the high-pass and marker 1 for the low-pass
// frequency, and hide the rest.
for (i = 2; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
audible = (globaldevicedata.mute[activechan] == 0);
MoveFilterPoint(0, !audible, globaldevicedata.xoverarray[activechan].xoverex.xover.hipass.freq);
MoveFilterPoint(1, !audible, globaldevicedata.xoverarray[activechan].xoverex.xover.lopass.freq);
break;
case DATATYPE.FIRHEADER:
for (i = 2; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].Visibility = Visibility.Hidden;
}

audible = (globaldevicedata.mute[activechan] == 0);
MoveFilterPoint(0, !audible, globaldevicedata.firparameter[activechan].firheader.fhp);
MoveFilterPoint(1, !audible, globaldevicedata.firparameter[activechan].firheader.flp);
break;
case DATATYPE.SPEAKER:
psum.Visibility = Visibility.Hidden;
for (i = 0; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].Visibility = Visibility.Hidden;
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
return;
}

/// <summary>
/// Redraws after Format changes. The curve update is guarded by the null check, but the marker
/// update that follows it is not.
/// </summary>
private void ChangeFormat()
{
switch (format)
{
case DATATYPE.MASTEREQ:
case DATATYPE.GRAPHICEQ:
if (globaldevicedata != null)
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
break;
case DATATYPE.CHANNELEQ:
case DATATYPE.LINEARRAYEQ:
case DATATYPE.MXOVER:
case DATATYPE.FIRHEADER:
if (globaldevicedata != null)
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
// Brings back the sum view that the master formats hid.
if (showsum)
{
psum.Visibility = Visibility.Visible;
for (int i = 0; i < 1; i++)
{
polyline[i].Opacity = 0.3;
}
}
UpdateFilterPoints(activechan);
break;
case DATATYPE.SPEAKER:
if (globaldevicedata != null)
for (int i = 0; i < 1; i++)
{
UpdatePolyLine0(i);
}
UpdateFilterPoints(activechan);
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
}

/// <summary>
/// Draws one band's response into psingle for the hover highlight, using the current dbscaler. In
/// the phase view nothing is drawn; for FIRHEADER, eq is ignored and the FIR response is shown.
/// </summary>
private void UpdateSinglePolyLine(int c, int eq)
{
Point point;
point = new Point();

if (ShowMagnitude)
{
switch (Format)
{
case DATATYPE.MASTEREQ:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * mastereqpixels[c, eq].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.GRAPHICEQ:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * graphiceqpixels[c, eq].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.LINEARRAYEQ:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * arrayeqpixels[c, eq].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.CHANNELEQ:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * speakereqpixels[c, eq].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.MXOVER:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * xoverpixels[c, eq].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.FIRHEADER:
for (int i = 0; i < psingle.Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * firpixels[c].logM[i];
psingle.Points[i] = point;
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
}
}

/// <summary>
/// Converts the response picked by Format into points for curve c, then refreshes the markers and,
/// if shown, the sum. Master and graphic views draw their own totals for inputs 0 and 1. Channel
/// formats draw the stage total, or the full chain when ShowResult is set, optionally combined with
/// the speaker response.
/// </summary>
public void UpdatePolyLine0(int c)
{
Point point;
point = new Point();
switch (Format)
{
case DATATYPE.MASTEREQ:
if (c < 2)
{
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
rphase = mastereqpixels0[c].degPh[i];
// Wraps phase into -180..180 degrees: -200 % 360 stays -200 and becomes 160, while 400 becomes 40.
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
// A plot 250 pixels tall gives 10 pixels per dB for the 25 dB span and 5 for the 50 dB span.
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
for (int i = 0; i < polyline[c].Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * mastereqpixels0[c].logM[i];
polyline[c].Points[i] = point;
}
}
}
break;
case DATATYPE.GRAPHICEQ:
if (c < 2)
{
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
rphase = graphiceqpixels0[c].degPh[i];
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
for (int i = 0; i < polyline[c].Points.Count; i++)
{
point.X = i;
point.Y = dbscaler * graphiceqpixels0[c].logM[i];
polyline[c].Points[i] = point;
}
}
}
break;
case DATATYPE.LINEARRAYEQ:
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
rphase = firpixels0[c].degPh[i];
}
else
{
rphase = arrayeqpixels0[c].degPh[i];
}
if (showspeaker)
{
rphase += speakerpixels[c].degPh[i];
}
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
double cosphase, magnitude, hz, real, imag;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
magnitude = firpixels0[c].linM[i];
cosphase = firpixels0[c].radPh[i];
}
else
{
magnitude = arrayeqpixels0[c].linM[i];
cosphase = arrayeqpixels0[c].radPh[i];
}
if (showspeaker)
{
// The speaker response is multiplied in and its phase added before the value becomes complex. 10 *
// log10 of the power equals 20 * log10 of the magnitude, so linM 0.5 gives about -6.02 dB.
magnitude *= speakerpixels[c].linM[i] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
cosphase += speakerpixels[c].radPh[i];
}
real = Math.Cos(cosphase) * magnitude;
imag = Math.Sin(cosphase) * magnitude;
hz = 10 * Math.Log10(real * real + imag * imag);
point.Y = (dbscaler * hz);
point.X = i;
polyline[c].Points[i] = point;
}
}
break;
case DATATYPE.CHANNELEQ:
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
rphase = firpixels0[c].degPh[i];
}
else
{
rphase = speakereqpixels0[c].degPh[i];
}
if (showspeaker)
{
rphase += speakerpixels[c].degPh[i];
}
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
double cosphase, magnitude, hz, real, imag;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
magnitude = firpixels0[c].linM[i];
cosphase = firpixels0[c].radPh[i];
}
else
{
magnitude = speakereqpixels0[c].linM[i];
cosphase = speakereqpixels0[c].radPh[i];
}
if (showspeaker)
{
magnitude *= speakerpixels[c].linM[i] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
cosphase += speakerpixels[c].radPh[i];
}
real = Math.Cos(cosphase) * magnitude;
imag = Math.Sin(cosphase) * magnitude;
hz = 10 * Math.Log10(real * real + imag * imag);
point.Y = (dbscaler * hz);
point.X = i;
polyline[c].Points[i] = point;
}
}
break;
case DATATYPE.MXOVER:
if (!ShowMagnitude)
{
float rPhase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
rPhase = (float)firpixels0[c].degPh[i];
}
else
{
rPhase = (float)xoverpixels0[c].degPh[i];
}
if (showspeaker)
{
rPhase += (float)speakerpixels[c].degPh[i];
}
// Unlike the other views, 180 degrees itself wraps to -180 here, and the phase is computed as
// float.
rPhase %= 360;
if (rPhase < -180)
{
rPhase += 360;
}
else if (rPhase >= 180)
{
rPhase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rPhase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
double cosphase, magnitude, real, imag;
double hz;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
magnitude = firpixels0[c].linM[i];
cosphase = firpixels0[c].radPh[i];
}
else
{
magnitude = xoverpixels0[c].linM[i];
cosphase = xoverpixels0[c].radPh[i];
}
if (showspeaker)
{
magnitude *= speakerpixels[c].linM[i] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
cosphase += speakerpixels[c].radPh[i];
}
real = Math.Cos(cosphase) * magnitude;
imag = Math.Sin(cosphase) * magnitude;
hz = 10 * Math.Log10(real * real + imag * imag);
point.Y = (dbscaler * hz);
point.X = i;
polyline[c].Points[i] = point;
}
}
break;
case DATATYPE.FIRHEADER:
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
// Both branches read the FIR chain result, because the FIR stage total is that result.
if (showresult)
{
rphase = firpixels0[c].degPh[i];
}
else
{
rphase = firpixels0[c].degPh[i];
}
if (showspeaker)
{
rphase += speakerpixels[c].degPh[i];
}
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
double cosphase, magnitude, hz, real, imag;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
if (showresult)
{
magnitude = firpixels0[c].linM[i];
cosphase = firpixels0[c].radPh[i];
}
else
{
magnitude = firpixels0[c].linM[i];
cosphase = firpixels0[c].radPh[i];
}
if (showspeaker)
{
magnitude *= speakerpixels[c].linM[i] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
cosphase += speakerpixels[c].radPh[i];
}
real = Math.Cos(cosphase) * magnitude;
imag = Math.Sin(cosphase) * magnitude;
hz = 10 * Math.Log10(real * real + imag * imag);
point.Y = (dbscaler * hz);
point.X = i;
polyline[c].Points[i] = point;
}
}
break;
case DATATYPE.SPEAKER:
if (!ShowMagnitude)
{
double rphase;
for (int i = 0; i < polyline[c].Points.Count; i++)
{
rphase = speakerpixels[c].degPh[i];
rphase %= 360;
if (rphase < -180)
{
rphase += 360;
}
else if (rphase > 180)
{
rphase -= 360;
}
point.X = i;
point.Y = 230.0 / 360 * rphase;
polyline[c].Points[i] = point;
}
}
else
{
if (!Show50db)
{
dbscaler = bodeplot.Height / 25;
}
else
{
dbscaler = bodeplot.Height / 50;
}
for (int i = 0; i < polyline[c].Points.Count; i++)
{
double cosphase, real, sinphase, imag;
double hz;
if (showresult)
{
// Both branches compute the same value, so the speaker view always shows the loaded response
// alone.
cosphase = Math.Cos(speakerpixels[c].radPh[i]) * speakerpixels[c].linM[i];
real = cosphase;
sinphase = Math.Sin(speakerpixels[c].radPh[i]) * speakerpixels[c].linM[i];
imag = sinphase;
}
else
{
cosphase = Math.Cos(speakerpixels[c].radPh[i]) * speakerpixels[c].linM[i];
real = cosphase;
sinphase = Math.Sin(speakerpixels[c].radPh[i]) * speakerpixels[c].linM[i];
imag = sinphase;
}
hz = (real * real) + (imag * imag);
hz = 10 * Math.Log10(hz);
point.Y = (dbscaler * hz);
point.X = i;
polyline[c].Points[i] = point;
}
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
// Markers sit on curve points, so they are refreshed after every redraw; the sum uses the same
// chain results.
UpdateFilterPoints(c);

if (showsum)
{
CalculateSum0(ref psum);
}
}

/// <summary>
/// Raises and thickens the curve of channel c, returns the previously raised curve to normal, and
/// recolors and repositions the markers. ActiveChannel sets activechan before calling, so prevchan
/// ends up as c, which is the curve restored on the next change.
/// </summary>
private void BringFilterCurveToForeground(int c)
{
SolidColorBrush b = new SolidColorBrush(MainDSP.GetChannelColor(c));
if (prevchan > -1)
{
Panel.SetZIndex(polyline[prevchan], 1);
polyline[prevchan].StrokeThickness = 1;
}
prevchan = activechan;
activechan = c;
Panel.SetZIndex(polyline[activechan], 2);
polyline[activechan].StrokeThickness = 2;
for (int i = 0; i < NROFFILTERPOINTS; i++)
{
filterpoints[i].Stroke = b;
}
UpdateFilterPoints(c);
}

/// <summary>
/// Setting it highlights that channel's curve and moves the markers onto it.
/// </summary>
public int ActiveChannel
{
get { return activechan; }
set
{
activechan = value;
BringFilterCurveToForeground(value);
}
}

/// <summary>
/// A white, zero-depth, blurred drop shadow works as a glow around the active curve while a marker
/// is hovered.
/// </summary>
private void AddEffect()
{
DropShadowEffect myDropShadowEffect = new DropShadowEffect();
myDropShadowEffect.Color = Colors.White;
myDropShadowEffect.ShadowDepth = 0;
myDropShadowEffect.BlurRadius = 8;
polyline[activechan].Effect = myDropShadowEffect;
}

private void RemoveEffect()
{
polyline[activechan].Effect = null;
}

/// <summary>
/// Undoes the hover highlight: removes the glow on Windows NT version 6 or later, hides psingle and
/// sends HIGHLIGHT with b false.
/// </summary>
private void RemoveHilite()
{
bool win7orgreater = System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6;
if (win7orgreater)
{
// A BitmapEffect is cleared if one is present; otherwise the Effect set by AddEffect is removed.
if (polyline[activechan].BitmapEffect == null)
{
RemoveEffect();
}
else
{
polyline[activechan].BitmapEffect = null;
}
}
if (psingle.Visibility == Visibility.Visible)
{
psingle.Visibility = Visibility.Hidden;
}
ni.ni = Bodeplot.NOFIFYINFO.HIGHLIGHT;
ni.b = false;
SendNotify();
}

/// <summary>
/// Setting the format always redraws, even when the value does not change.
/// </summary>
public DATATYPE Format
{
get { return format; }
set
{
format = value;
ChangeFormat();
}
}
/// <summary>
/// Sends the shared ni to the delegate when one is attached; the result is always 0.
/// </summary>
int SendNotify()
{
if (BodeplotNotify != null) BodeplotNotify.Invoke(ni);
return 0;
}

/// <summary>
/// Applies a left-drag edit to the hovered marker's parameter. Frequency is clamped to 20..20000 Hz
/// and gain to -18..+12 dB, then the band, the stage total, every later stage, the single curve,
/// the main curve and the markers are recomputed, and FREQGAIN is sent.
/// </summary>
private void ChangeFreqGainValues(double f, double g)
{
if (f > 20000)
{
f = 20000;
}
else if (f < 20)
{
f = 20;
}
if (g > 12)
{
g = 12;
}
else if (g < -18)
{
g = -18;
}
switch (this.Format)
{
case DATATYPE.MASTEREQ:
globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq.freq = (float)f;
globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq.gain = (float)g;
globaldevicedata.mastereqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.CHANNELEQ:
globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq.freq = (float)f;
globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq.gain = (float)g;
globaldevicedata.channeleqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.LINEARRAYEQ:
globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq.freq = (float)f;
globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq.gain = (float)g;
globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.GRAPHICEQ:
// Graphic EQ bands change gain only; the pointer's frequency is ignored, and the gain is mirrored
// into the graphiceq value list.
globaldevicedata.graphiceq[activechan].v[ni.filterpoint] = globaldevicedata.graphicseqarray[activechan, ni.filterpoint].eq.gain = (float)g;
globaldevicedata.graphicseqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.MXOVER:
switch (ni.filterpoint)
{
case 0:
// Crossover edits change frequency only and skip the gain; no per-band Parameter call is made.
globaldevicedata.xoverarray[activechan].xoverex.xover.hipass.freq = (float)f;
break;
case 1:
globaldevicedata.xoverarray[activechan].xoverex.xover.lopass.freq = (float)f;
break;
default:
break;
}
break;
case DATATYPE.FIRHEADER:
switch (ni.filterpoint)
{
case 0:
// For FIR header type 2, the high-pass may not move above the low-pass, nor the low-pass below the
// high-pass. Such a move returns before anything is recomputed or sent.
if (globaldevicedata.firparameter[activechan].firheader.type == 2 && f > globaldevicedata.firparameter[activechan].firheader.flp)
{
return;
}
else
{
globaldevicedata.firparameter[activechan].firheader.fhp = (float)f;
}
break;
case 1:
if (globaldevicedata.firparameter[activechan].firheader.type == 2 && f < globaldevicedata.firparameter[activechan].firheader.fhp)
{
return;
}
else
{
globaldevicedata.firparameter[activechan].firheader.flp = (float)f;
}
break;
}
break;
default:
return;
}
// Each step reads the previous step's output, so this order must be kept.
this.CalculateFilter(this.Format, this.activechan, this.ni.filterpoint);
this.CalculateFilter0(this.Format, this.activechan);
this.CalculateFilter00(this.Format, this.activechan);
this.UpdateSinglePolyLine(this.activechan, this.ni.filterpoint);
this.UpdatePolyLine0(this.activechan);
this.UpdateFilterPoints(this.activechan);
ni.ni = Bodeplot.NOFIFYINFO.FREQGAIN;
SendNotify();
}

/// <summary>
/// Q is at least 0.4, at most 2 for 12 dB/oct low-pass, high-pass and all-pass filters, and
/// otherwise at most 40. For example, 5 on a 12 dB high-pass becomes 2, while on any other type it
/// stays 5.
/// </summary>
private double LimitQ(ref EQPARAMETER eq, double q)
{
if (q < 0.4)
{
q = 0.4;
}
else
{
if (eq.type == FILTERTYPES.LOPASS || eq.type == FILTERTYPES.HIPASS)
{
if (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)
{
if (q > 2)
{
return 2;
}
}
}
if (eq.type == FILTERTYPES.ALLPASS && eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE && q > 2)
{
q = 2;
}
else if (q > 40)
{
q = 40;
}
}
return q;
}

private void ChangeQualityValue(double q)
{
switch (Format)
{
case DATATYPE.MASTEREQ:
q = LimitQ(ref globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq, q);
globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq.quality = (float)q;
globaldevicedata.mastereqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.CHANNELEQ:
q = LimitQ(ref globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq, q);
globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq.quality = (float)q;
globaldevicedata.channeleqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.LINEARRAYEQ:
q = LimitQ(ref globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq, q);
globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq.quality = (float)q;
globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].Parameter(coeff.samplerate);
break;
case DATATYPE.GRAPHICEQ:
// for graphic eq all Q have to be equal
if (q < 3)
{
q = 3;
}
else if (q > 10)
{
q = 10;
}
// The clamped Q, 3 to 10, is written to all 31 bands, and each band is recomputed here; the shared
// call below then recomputes the hovered band once more.
globaldevicedata.graphiceq[activechan].quality = (float)q;
for (int i = 0; i < 31; i++)
{
globaldevicedata.graphicseqarray[activechan, i].eq.quality = (float)q;
globaldevicedata.graphicseqarray[activechan, i].Parameter(coeff.samplerate);
CalculateFilter(DATATYPE.GRAPHICEQ, activechan, i);
}
break;
default:
return;
}
// Same recompute order as ChangeFreqGainValues, ending with a QUALITY notification.
CalculateFilter(Format, activechan, ni.filterpoint);
CalculateFilter0(Format, activechan);
CalculateFilter00(Format, activechan);
UpdateSinglePolyLine(activechan, ni.filterpoint);
UpdatePolyLine0(activechan);
UpdateFilterPoints(activechan);
ni.ni = Bodeplot.NOFIFYINFO.QUALITY;
SendNotify();
}

/// <summary>
/// Stores in dragvalue.Y the value a drag starts from: gain for the left button, Q for the right,
/// and the hovered marker's frequency in the FIR view. Formats without a case, such as the
/// crossover, keep the earlier value. Y is unused and every path returns true, so a drag always
/// captures the mouse.
/// </summary>
bool GetVerticalValueForPoint(bool leftbutton, double Y)
{
switch (Format)
{
case DATATYPE.MASTEREQ:
if (leftbutton)
{
dragvalue.Y = globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq.gain;
}
else
{
dragvalue.Y = globaldevicedata.mastereqarray[activechan, ni.filterpoint].eq.quality;
}
break;
case DATATYPE.CHANNELEQ:
if (leftbutton)
{
dragvalue.Y = globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq.gain;
}
else
{
dragvalue.Y = globaldevicedata.channeleqarray[activechan, ni.filterpoint].eq.quality;
}
break;
case DATATYPE.LINEARRAYEQ:
if (leftbutton)
{
dragvalue.Y = globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq.gain;
}
else
{
dragvalue.Y = globaldevicedata.linearrayeqarray[activechan, ni.filterpoint].eq.quality;
}
break;
case DATATYPE.GRAPHICEQ:
if (leftbutton)
{
// Reading the graphic EQ gain also copies it into the graphiceq value list.
dragvalue.Y = globaldevicedata.graphiceq[activechan].v[ni.filterpoint] = globaldevicedata.graphicseqarray[activechan, ni.filterpoint].eq.gain;
}
else
{
dragvalue.Y = globaldevicedata.graphiceq[activechan].quality;
}
break;
case DATATYPE.FIRHEADER:
switch (ni.filterpoint)
{
case 0:
dragvalue.Y = globaldevicedata.firparameter[activechan].firheader.fhp;
break;
case 1:
dragvalue.Y = globaldevicedata.firparameter[activechan].firheader.flp;
break;
default:
dragvalue.Y = 0;
break;
}
break;
default:
return true;
}
return true;
}

/// <summary>
/// Shared hover handler of the markers. Entering shows the band's single curve and glow, and sends
/// HIGHLIGHT with the marker index. Leaving removes the highlight unless a drag holds the mouse
/// capture, in which case MouseButtonUp removes it later.
/// </summary>
private void bodeplot_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
{
Ellipse el = sender as Ellipse;
int index = int.Parse(el.Tag.ToString());
if ((bool)e.NewValue != false)
{
mouseoverfilterpoint = true;
UpdateSinglePolyLine(activechan, index);
if (psingle.Visibility == Visibility.Hidden)
{
psingle.Visibility = Visibility.Visible;
}
bool win7orgreater = System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6;
if (win7orgreater)
{
AddEffect();
}
ni.ni = Bodeplot.NOFIFYINFO.HIGHLIGHT;
ni.filterpoint = index;
ni.b = (bool)e.NewValue;
SendNotify();
}
else
{
mouseoverfilterpoint = false;
if (!bodeplot.IsMouseCaptured)
{
RemoveHilite();
}
}
}

/// <summary>
/// Without capture, a pressed button over a marker starts a drag by recording the start position
/// and value and capturing the mouse. With capture, the right button edits Q and the left edits
/// frequency and gain from the pointer.
/// </summary>
private void bodeplot_MouseMove(object sender, MouseEventArgs e)
{
Canvas c = sender as Canvas;
Point p = e.GetPosition(c);
if (!bodeplot.IsMouseCaptured)
{
if (mouseoverfilterpoint && e.LeftButton == MouseButtonState.Pressed)
{
dragpoint.Y = p.Y;
dragpoint.X = p.X;
if (GetVerticalValueForPoint(true, p.Y))
{
bodeplot.CaptureMouse();
}
this.Cursor = Cursors.Hand;
}
else if (mouseoverfilterpoint && e.RightButton == MouseButtonState.Pressed)
{
dragpoint.Y = p.Y;
dragpoint.X = p.X;
if (GetVerticalValueForPoint(false, p.Y))
{
bodeplot.CaptureMouse();
}
this.Cursor = Cursors.Hand;
}
}
else
{
if (e.RightButton == MouseButtonState.Pressed)
{
double deltaY = p.Y - dragpoint.Y;
if (deltaY != 0)
{
// Q changes with the square of the vertical distance and keeps its sign; with dbscaler 4, moving 8
// pixels changes Q by 8 * 8 / 4 / 4 = 4.
this.ChangeQualityValue((dragvalue.Y + deltaY * Math.Abs(deltaY) / 4 / dbscaler));
}
}
else if (e.LeftButton == MouseButtonState.Pressed)
{
double deltaY = p.Y - dragpoint.Y;
double deltaX = p.X - dragpoint.X;
if (deltaY != 0 || deltaX != 0)
{
// Frequency comes straight from the pointer column, while gain moves one dB per dbscaler pixels
// from the start value; with dbscaler 5, a 10 pixel move changes gain by 2 dB.
this.ChangeFreqGainValues(FA.GetFreqForPoint(coeff.nrofpoints, (int)p.X), (dragvalue.Y + deltaY / dbscaler));
}
}
}
}

/// <summary>
/// Ends a drag when either button is released; cursor, capture and highlight are reset only if the
/// canvas held the capture.
/// </summary>
private void MouseButtonUp()
{
if (bodeplot.IsMouseCaptured)
{
this.Cursor = Cursors.Arrow;
bodeplot.ReleaseMouseCapture();
RemoveHilite();
}
}

private void bodeplot_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
{
MouseButtonUp();
}

private void bodeplot_MouseRightButtonUp(object sender, MouseButtonEventArgs e)
{
MouseButtonUp();
}

/// <summary>
/// Fills the shared InfoTip just before it opens, using the marker index from the Tag. Frequencies
/// below 1000 Hz show in Hz and others in kHz, with one decimal; for example, 2500 shows as 2.5
/// kHz. Low- and high-pass bands show their slope, plus Q at 12 dB/oct, while other bands show
/// gain.
/// </summary>
private void e_ToolTipOpening(object sender, ToolTipEventArgs e)
{
Ellipse o = sender as Ellipse;
int i = int.Parse(o.Tag.ToString());
string ct;
switch (Format)
{
case DATATYPE.MASTEREQ:
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = "EQ " + (i + 1).ToString();
if (globaldevicedata.mastereqarray[activechan, i].eq.freq < 1000)
{
info.tb2.Text = globaldevicedata.mastereqarray[activechan, i].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
}
else
{
info.tb2.Text = (globaldevicedata.mastereqarray[activechan, i].eq.freq / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
}
if (globaldevicedata.mastereqarray[activechan, i].eq.type == DSP.FILTERTYPES.LOPASS || globaldevicedata.mastereqarray[activechan, i].eq.type == DSP.FILTERTYPES.HIPASS)
{
if (globaldevicedata.mastereqarray[activechan, i].eq.slope == SLOPE_TYPES.SIX_DB_SLOPE)
{
info.tb2.Text += "6 dB/Oct";
}
else
{
info.tb2.Text += "12 dB/Oct\n" + globaldevicedata.mastereqarray[activechan, i].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
}
}
else
{
info.tb2.Text += globaldevicedata.mastereqarray[activechan, i].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
}
break;
case DATATYPE.CHANNELEQ:
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = "EQ " + (i + 1).ToString();
if (globaldevicedata.channeleqarray[activechan, i].eq.freq < 1000)
{
info.tb2.Text = globaldevicedata.channeleqarray[activechan, i].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
}
else
{
info.tb2.Text = (globaldevicedata.channeleqarray[activechan, i].eq.freq / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
}
if (globaldevicedata.channeleqarray[activechan, i].eq.type == DSP.FILTERTYPES.LOPASS || globaldevicedata.channeleqarray[activechan, i].eq.type == DSP.FILTERTYPES.HIPASS)
{
if (globaldevicedata.channeleqarray[activechan, i].eq.slope == SLOPE_TYPES.SIX_DB_SLOPE)
{
info.tb2.Text += "6 dB/Oct";
}
else
{
info.tb2.Text += "12 dB/Oct\n" + globaldevicedata.channeleqarray[activechan, i].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
}
}
else
{
info.tb2.Text += globaldevicedata.channeleqarray[activechan, i].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
}
break;
case DATATYPE.LINEARRAYEQ:
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = "EQ " + (i + 1).ToString();
if (globaldevicedata.linearrayeqarray[activechan, i].eq.freq < 1000)
{
info.tb2.Text = globaldevicedata.linearrayeqarray[activechan, i].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
}
else
{
info.tb2.Text = (globaldevicedata.linearrayeqarray[activechan, i].eq.freq / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
}
if (globaldevicedata.linearrayeqarray[activechan, i].eq.type == DSP.FILTERTYPES.LOPASS || globaldevicedata.linearrayeqarray[activechan, i].eq.type == DSP.FILTERTYPES.HIPASS)
{
if (globaldevicedata.linearrayeqarray[activechan, i].eq.slope == SLOPE_TYPES.SIX_DB_SLOPE)
{
info.tb2.Text += "6 dB/Oct";
}
else
{
info.tb2.Text += "12 dB/Oct\n" + globaldevicedata.linearrayeqarray[activechan, i].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
}
}
else
{
info.tb2.Text += globaldevicedata.linearrayeqarray[activechan, i].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
}
break;
case DATATYPE.GRAPHICEQ:
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = "EQ " + (i + 1).ToString();
if (globaldevicedata.graphicseqarray[activechan, i].eq.freq < 1000)
{
info.tb2.Text = globaldevicedata.graphicseqarray[activechan, i].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
}
else
{
info.tb2.Text = (globaldevicedata.graphicseqarray[activechan, i].eq.freq / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
}
info.tb2.Text += globaldevicedata.graphicseqarray[activechan, i].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
break;
case DATATYPE.MXOVER:
// Marker 0 is labelled as the high-pass and marker 1 as the low-pass.
ct = "HIPASS";
if (i == 1)
{
ct = "LOPASS";
}
float f = globaldevicedata.xoverarray[activechan].xoverex.xover.hipass.freq;
if (i == 1)
{
f = globaldevicedata.xoverarray[activechan].xoverex.xover.lopass.freq;
}
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = ct;
if (f < 1000)
{
info.tb2.Text = f.ToString("F01", CultureInfo.InvariantCulture) + " Hz";
}
else
{
info.tb2.Text = (f / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz";
}
break;
case DATATYPE.FIRHEADER:
string fir;
fir = "HIPASS";
if (i == 1)
{
fir = "LOPASS";
}
float z = globaldevicedata.firparameter[activechan].firheader.fhp;
if (i == 1)
{
z = globaldevicedata.firparameter[activechan].firheader.flp;
}
info.tb1.Foreground = polyline[activechan].Stroke as SolidColorBrush;
info.tb1.Text = fir;
if (z < 1000)
{
info.tb2.Text = z.ToString("F01", CultureInfo.InvariantCulture) + " Hz";
}
else
{
info.tb2.Text = (z / 1000).ToString("F01", CultureInfo.InvariantCulture) + " kHz";
}
break;
case DATATYPE.LINEARRAYDELAY:
break;
case DATATYPE.MASTERDELAY:
break;
case DATATYPE.CHANNELDELAY:
break;
case DATATYPE.MDYNAMICS:
break;
default:
break;
}
}
/// <summary>
/// Shows the delay temperature rounded to whole degrees. Index 0 shows Celsius; otherwise it shows
/// C * 1.8 + 32 in Fahrenheit, so 20 °C shows as 68 °F.
/// </summary>
public void SetTempValue()
{
if (tempunit.SelectedIndex == 0)
{
tempvalue.Text = Math.Round(globaldevicedata.delaytemp, 0) + " °C";
}
else
{
tempvalue.Text = Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0) + " °F";
}
}

/// <summary>
/// Matches the unit box to the crossover delay unit and pushes the crossover settings to the
/// crossover controls, with events off so the unit change does not trigger another conversion.
/// </summary>
public void SetAllDelays()
{
enable_events = false;
delayunit.SelectedIndex = (int)(globaldevicedata.xoverarray[0].xoverex.delay.unit);
for (int i = 0; i < 1; i++)
{
globaldevicedata.mainwindow.xoverwindow.xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
}
enable_events = true;
}

/// <summary>
/// Converts each crossover delay to milliseconds at oldtemp, then into the selected unit at the
/// current temperature, so the delay time is kept when the unit or the temperature changes.
/// </summary>
private void UpdateDelayParameter(float oldtemp)
{
DSP.DELAYUNIT u = (DSP.DELAYUNIT)delayunit.SelectedIndex;
float f;
for (int i = 0; i < 1; i++)
{
f = Delay.DelayInMS(globaldevicedata.xoverarray[i].xoverex.delay.delayvalue, globaldevicedata.xoverarray[i].xoverex.delay.unit, oldtemp);
globaldevicedata.xoverarray[i].xoverex.delay.unit = u;
globaldevicedata.xoverarray[i].xoverex.delay.delayvalue = Delay.DelayInUnit((float)(f / 1000), u, globaldevicedata.delaytemp);
}
}

/// <summary>
/// Writes each channel's whole crossover block, which carries its delay, to the device.
/// </summary>
private void WriteAllDelays()
{
for (int i = 0; i < 1; i++)
{
DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, i, 0, ref globaldevicedata.xoverarray[i].xoverex);
}
}

/// <summary>
/// Sends the temperature as a float written bit for bit into the request buffer through
/// SingleInt32Union. When the device answers 1, the value it left in the buffer becomes the
/// temperature, and the display and delays are refreshed.
/// </summary>
private void WriteDelayTemp()
{
globaldevicedata.mr.request = REQUESTTYPE.WRITE;
globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
globaldevicedata.mr.idc = globaldevicedata.delaytempID;
SingleInt32Union a = new SingleInt32Union();
a.fval = globaldevicedata.delaytemp;
Marshal.WriteInt32(globaldevicedata.mr.lParam, a.ival);
if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
{
a.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
globaldevicedata.delaytemp = a.fval;
temp(a.fval);
SetAllDelays();
}
}

/// <summary>
/// Converts at the unchanged temperature, so only the unit changes, then writes the delays to the
/// device.
/// </summary>
private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
{
if (enable_events)
{
UpdateDelayParameter(globaldevicedata.delaytemp);
SetAllDelays();
WriteAllDelays();
}
}
/// <summary>
/// Only the display changes; the stored temperature stays in Celsius.
/// </summary>
private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
{
if (enable_events)
{
SetTempValue();
}
}

/// <summary>
/// Keeps digits, '.', '-' and ',' (turned into '.'), skips spaces and stops at the first other
/// character, then parses with the invariant culture. '21,5 °C' becomes 21.5; text with no number
/// fails.
/// </summary>
private bool GetTempFromString(ref string s, out float fval)
{
fval = 0;
string str = "";
foreach (char c in s)
{
if ((c >= 0x30 && c <= 0x39) || c == '.' || c == ',' || c == '-')
{
if (c == ',')
{
str += '.';
}
else
{
str += c;
}
continue;
}
if (c == 32)
continue;
// otherwise
break;
}
return float.TryParse(str, System.Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
}

/// <summary>
/// Stores a Celsius temperature and refreshes the display; it neither converts delays nor writes to
/// the device.
/// </summary>
public void temp(float val)
{
globaldevicedata.delaytemp = val;
SetTempValue();
}

/// <summary>
/// Steps the shown value down one unit of the shown scale, converts Fahrenheit to Celsius by
/// subtracting 32 and multiplying by 5/9, and clamps to -20..60 °C. The old temperature is kept
/// because UpdateDelayParameter needs it after temp stores the new one. Unreadable text just
/// redisplays the stored temperature.
/// </summary>
private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
{
float f;
string s = tempvalue.Text;
if (GetTempFromString(ref s, out f))
{
f--;
if (tempunit.SelectedIndex == 1)
{
f = (f - 32) * 0.5555556f;
}
if (f < -20)
{
f = -20;
}
else if (f > 60)
{
f = 60;
}
float oldtemp = globaldevicedata.delaytemp;
temp(f);
UpdateDelayParameter(oldtemp);
SetAllDelays();
WriteAllDelays();
WriteDelayTemp();
}
else
{
temp(globaldevicedata.delaytemp);
}
}

/// <summary>
/// Same as the down step but one degree up; for example, 70 °F becomes 71, stored as about 21.7 °C.
/// </summary>
private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
{
float f;
string s = tempvalue.Text;
if (GetTempFromString(ref s, out f))
{
f++;
if (tempunit.SelectedIndex == 1)
{
f = (f - 32) * 0.5555556f;
}
if (f < -20)
{
f = -20;
}
else if (f > 60)
{
f = 60;
}
float oldtemp = globaldevicedata.delaytemp;
temp(f);
UpdateDelayParameter(oldtemp);
SetAllDelays();
WriteAllDelays();
WriteDelayTemp();
}
else
{
temp(globaldevicedata.delaytemp);
}
}

/// <summary>
/// Takes the typed value without a step, using the same conversion, clamping and write sequence.
/// </summary>
private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
{
float f;
string s = tempvalue.Text;
if (GetTempFromString(ref s, out f))
{
if (tempunit.SelectedIndex == 1)
{
f = (f - 32) * 0.5555556f;
}
if (f < -20)
{
f = -20;
}
else if (f > 60)
{
f = 60;
}
float oldtemp = globaldevicedata.delaytemp;
temp(f);
UpdateDelayParameter(oldtemp);
SetAllDelays();
WriteAllDelays();
WriteDelayTemp();
}
else
{
temp(globaldevicedata.delaytemp);
}
}
/// <summary>
/// Discards typed text by redisplaying the stored temperature.
/// </summary>
private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
{
temp(globaldevicedata.delaytemp);
}
}
}
