/*
 * Holds the in-memory model of one DSP device: its native handle, a request structure with an
 * unmanaged buffer, and per-channel filter, delay, crossover, dynamics, routing and amplifier
 * settings. Input-side arrays are sized by NROFINPCHAN (2) and output-side arrays by NROFOUTCHAN
 * (1). The constructor fills these arrays with defaults. It spaces the parametric EQ bands
 * logarithmically between 20 Hz and 20 kHz, takes the graphic EQ bands from a fixed 31-value
 * frequency table, and sets every delay, crossover and amplifier entry to a neutral starting
 * value.
 */
using System.Runtime.InteropServices;
using System.Text;
using System;

namespace DSPControllerUI
{
    public class DEVICE
    {
        public const int NR_OF_GPIS = 5;
        public const int NROFINPCHAN = 2;
        public const int NROFOUTCHAN = 1;
        public MainDSP mainwindow;
        public Int64 hdev; // Handle is 64 Bit on x64 machines
        public MREQUEST mr = new MREQUEST();
        public DEVICESETTING devicesetting;
        public MCONFIGURATION configuration;
        public MSUPERVISION supervision;
        public int fingerprint;
        /// <summary>
        /// "-" marks that no preset has been loaded yet; the constructor uses the same marker for
        /// configuration.devicetype and configuration.revision.
        /// </summary>
        public string loadedpreset = "-";
        public string presettitle = "-";
        public string objectname = "DSPControllerUI";
        public StringBuilder sb = new StringBuilder("");
        public const int NROFMASTEREQ = 10;
        public const int NROFCHANNELEQ = 6;
        public const int NROFLINEARRAYEQ = 5;
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;
        public const int NROFUSERPRESET = 30;
        public const int NROFFACTPRESET = 60;
        /// <summary>
        /// Every EQ and crossover Parameter call in the constructor is computed at this rate.
        /// </summary>
        private double samplerate = 48000;

        /// <summary>
        /// These one-element initializers must stay as long as NROFOUTCHAN, because the constructor
        /// writes model[i] and related arrays for each output channel.
        /// </summary>
        public string[] speaker = { ",1" };

        public string[] model = new string[1];
        public int[] nrofspk = new int[1];


        public double[] GrilleToMicrophone = { 1 };
        public double[] AcousticCenterToGrille = new double[1];
        public double[] Grille = { 1 };

        public enum BRAND {
            NEUTRAL,
            GALLADEX,
            EV
        };
        public struct AMPINFO
        {
            public float gain;
            public string name;
            public int brand;
        }

        public BRAND brand;

        /// <summary>
        /// Sized well above the channel count; the constructor only fills the first NROFOUTCHAN
        /// entries and leaves the rest at default values.
        /// </summary>
        public AMPINFO[] ampinfo = new AMPINFO[64];

        public DSP.EQ[,] mastereqarray = new DSP.EQ[NROFINPCHAN, NROFMASTEREQ]
            {
                {
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ()
                },
                {
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ()
                }
            };
        /// <summary>
        /// The column count of 31 must match the length of the frequency table f in the
        /// constructor, which is indexed by the same j.
        /// </summary>
        public DSP.EQ[,] graphicseqarray = new DSP.EQ[NROFINPCHAN, NROFGRAPHICSEQ]
            {
                {
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ()
                },
                {
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                    new DSP.EQ()
                }
            };
        /// <summary>
        /// Built with an explicit constructor; the constructor later sets quality to 3.0 to match
        /// the Q given to each graphic band.
        /// </summary>
        public DSP.MGRAPHICSEQ[] graphiceq = new DSP.MGRAPHICSEQ[NROFINPCHAN] { new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0) };
        public DSP.MDELAY[] masterdelay = new DSP.MDELAY[NROFINPCHAN];
        public DSP.EQ[,] channeleqarray = new DSP.EQ[NROFOUTCHAN, NROFCHANNELEQ]
            {
                {
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ()
                }
            };
        public DSP.EQ[,] linearrayeqarray = new DSP.EQ[NROFOUTCHAN, NROFLINEARRAYEQ]
            {
                {
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ(),
                    new DSP.EQ()
                }
            };
        public DSP.MDELAY[] linearraydelay = new DSP.MDELAY[NROFOUTCHAN];
        public DSP.MROUTING[] routing = new DSP.MROUTING[NROFOUTCHAN];
        public DSP.MDELAY[] channeldelay = new DSP.MDELAY[NROFOUTCHAN];
        public DSP.XOVER[] xoverarray = new DSP.XOVER[NROFOUTCHAN] { new DSP.XOVER() };
        public DSP.MDYNAMICS[] dynamicsarray = new DSP.MDYNAMICS[NROFOUTCHAN];
        public DSP.FIRPARAMETER[] firparameter = new DSP.FIRPARAMETER[NROFOUTCHAN];
        public int[] firbypass = new int[NROFOUTCHAN];
        public string[] description = { "" };
        public int[] mute = new int[NROFOUTCHAN];
        public float[] level = new float[NROFOUTCHAN];
        public string[] amplifier = { "" };
        public int[] amplifierid = new int[NROFOUTCHAN];
        public float[] amplifiergain = new float[NROFOUTCHAN];
        public int[] amplifiergainID = new int[NROFOUTCHAN];
        public int[] limitergainreduction = new int[NROFOUTCHAN];
        public int[] limitergainreductionid = new int[NROFOUTCHAN];
        public int[] templimitergainreduction = new int[NROFOUTCHAN];
        public int[] templimitergainreductionid = new int[NROFOUTCHAN];
        public int[] configled = new int[NROFOUTCHAN];
        public int dcmsid;
        public int dcmsidID;

        public int dcmsmask;
        public int dcmsmaskID;

        public int dcmsmode;
        public int dcmsmodeID;

        public int editid;
        public float delaytemp = 20;
        public int delaytempID;
        public int[] firID = new int[NROFOUTCHAN];

        public DEVICE()
        {
            // Fixed frequencies for the 31 graphic EQ bands, one per column of graphicseqarray,
            // running from 20 Hz to 20 kHz.
            float[] f = { 20, 25, 31.5f, 40, 50, 63, 80, 100, 125, 160,
                            200, 250, 315, 400, 500, 630, 800, 1000, 1250, 1600,
                            2000, 2500, 3150, 4000, 5000, 6300, 8000, 10000, 12500, 16000,
                            20000
            };



            // A 4096-byte unmanaged block for device requests, allocated once per DEVICE.
            mr.lParam = Marshal.AllocHGlobal(4096);
            // calculate frequencies of 10 band eq
            double log_1000_10 = Math.Log(1000);

            for (int i = 0; i < NROFINPCHAN; i++)
            {
                for (int j = 0; j < NROFMASTEREQ; j++)
                {
                    // Gives 20 * 1000^((j+1)/11), which splits 20 Hz to 20 kHz into 11 logarithmic
                    // steps and uses the 10 inner points: j=0 gives about 37.5 Hz and j=9 about
                    // 10.7 kHz.
                    float freq = (float)(20 * Math.Exp((j + 1) * log_1000_10 / 11));
                    mastereqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, freq, 0, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }
                for (int j = 0; j < NROFGRAPHICSEQ; j++)
                {
                    float freq = f[j];
                    // Q of 3.0 for each graphic band, compared with 0.7 for the parametric bands.
                    graphicseqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, freq, 0, 3.0f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }
                // The master delay starts bypassed, at zero, in milliseconds.
                masterdelay[i].bypass = true;
                masterdelay[i].delayvalue = 0;
                masterdelay[i].unit = DSP.DELAYUNIT.MS;
                graphiceq[i].quality = 3.0f;
            }

            // calculate frequencies of 5 band array eq
            for (int i = 0; i < NROFOUTCHAN; i++)
            {
                for (int j = 0; j < NROFLINEARRAYEQ; j++)
                {
                    // Same spacing with 6 steps, giving 5 inner points: j=0 is about 63 Hz and j=4
                    // about 6.3 kHz.
                    float freq = (float)(20 * Math.Exp((j + 1) * log_1000_10 / 6));
                    linearrayeqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, freq, 0, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }
                // calculate frequencies of 6 band channel eq
                for (int j = 0; j < NROFCHANNELEQ; j++)
                {
                    // Same spacing with 7 steps, giving 6 inner points: j=0 is about 54 Hz and j=5
                    // about 7.5 kHz.
                    float freq = (float)(20 * Math.Exp((j + 1) * log_1000_10 / 7));
                    channeleqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, freq, 0, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }
                // prepare default crossover
                xoverarray[i].xoverex.xover.hipass.freq = 20;
                // Both crossover edges are set before Parameter runs, so the default crossover
                // covers the full 20 Hz to 20 kHz band; xoverex is passed by ref.
                xoverarray[i].xoverex.xover.lopass.freq = 20000;
                xoverarray[i].Parameter(samplerate, ref xoverarray[i].xoverex);

                // Allocates a 41-character header buffer for each output channel's FIR parameters.
                firparameter[i].firheader.header = new char[41];

                model[i] = "No Speaker";
                nrofspk[i] = 1;
                ampinfo[i].gain = 39;
                ampinfo[i].name = "Default";
                ampinfo[i].brand = (int)BRAND.NEUTRAL;
                routing[i].flags = 128;
                // This display text matches the 39 dB gain stored in ampinfo[i] two lines above.
                amplifier[i] = "Default (39 dB)";
            }

            configuration.devicetype = configuration.revision = "-";
        }

        /// <summary>
        /// A single static encoder shared by all DEVICE instances.
        /// </summary>
        public static ASCIIEncoding enc = new ASCIIEncoding();

    }
}
