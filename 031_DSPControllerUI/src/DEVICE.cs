/*
 * Holds the host-side model of one DSP controller with two inputs and six outputs: EQ banks,
 * delays, routing, crossovers, dynamics, FIR settings, levels, mutes and amplifier data, plus a
 * device handle and a request object. The constructor is the class's only code. It fills every EQ
 * bank with peaking filters at fixed, log-spaced frequencies for a 48 kHz sample rate, opens each
 * crossover from 20 Hz to 20 kHz, and sets default speaker and amplifier names. Other code reads
 * and writes the public fields directly, as the preset window does with hdev.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Net.NetworkInformation;

namespace DSPControllerUI
{
    public class DEVICE
    {
        /// <summary>
        /// Entry of the ampinfo table; the constructor fills entry 0 with 39 dB gain and brand -1,
        /// a value outside the BRAND enum.
        /// </summary>
        public struct AMPINFO
        {
            public float gain;
            public string name;
            public int brand;
        }

        public static System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();

        public const int NR_OF_GPIS = 5;

        #region DSP Device

        /// <summary>
        /// These counts size the arrays below: master and graphic EQ rows run over the 2 inputs,
        /// while channel, line-array, crossover, delay and FIR arrays run over the 6 outputs.
        /// </summary>
        public const int NROFINPCHAN = 2;
        public const int NROFOUTCHAN = 6;
        public const int NROFMASTEREQ = 10;
        public const int NROFCHANNELEQ = 6;
        public const int NROFLINEARRAYEQ = 5;
        /// <summary>
        /// The 31 graphic bands match the 31 centre frequencies the constructor assigns, a third of
        /// an octave apart from 20 Hz to 20 kHz.
        /// </summary>
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;
        /// <summary>
        /// 30 user and 60 factory slots equal three and six pages of ten buttons in the preset
        /// selection window.
        /// </summary>
        public const int NROFUSERPRESET = 30;
        public const int NROFFACTPRESET = 60;
        public Main mainwindow;
        public enum BRAND
        {
            NEUTRAL,
            GALLADEX,
            EV
        }

        /// <summary>
        /// Handle that the preset window passes to DeviceInterface.DeviceMessage for each title
        /// read.
        /// </summary>
        public long hdev;
        public MREQUEST mr = new MREQUEST();
        public DEVICESETTING devicesetting;
        public MCONFIGURATION configuration;
        public MSUPERVISION supervision;
        public int fingerprint;
        /// <summary>
        /// These three strings, and the configuration's device type and revision, all start as "-".
        /// </summary>
        public string loadedpreset = "-";
        public string initialpreset = "-";
        public string presettitle = "-";
        public string objectname = "DSPControllerUI";
        public System.Text.StringBuilder sb = new StringBuilder("");

        /// <summary>
        /// Sample rate given to every EQ and crossover Parameter call in the constructor.
        /// </summary>
        private double samplerate = 48000;

        /// <summary>
        /// One entry per output. Unlike the sized initialisers further down, this list and the
        /// GrilleToMicrophone and Grille lists do not follow NROFOUTCHAN if it changes.
        /// </summary>
        public string[] speaker = { ",1", ",1",",1", ",1", ",1", ",1"};
        public string[] model = new string[NROFOUTCHAN];
        public int[] nrofspk = new int[NROFOUTCHAN];
        public double[] GrilleToMicrophone = { 1, 1, 1, 1, 1, 1 };
        public double[] AcousticCenterToGrille = new double[NROFOUTCHAN];
        public double[] Grille = { 1, 1, 1, 1, 1, 1 };
        public BRAND brand = 0;

        /// <summary>
        /// 64 amplifier entries; only entry 0 is filled here.
        /// </summary>
        public AMPINFO[] ampinfo = new AMPINFO[64];
        /// <summary>
        /// The nested initialiser must list exactly NROFINPCHAN rows of NROFMASTEREQ objects, or C#
        /// rejects it at compile time. The same holds for the graphic, channel, line-array,
        /// crossover, description and amplifier initialisers, so changing a constant means editing
        /// those lists too.
        /// </summary>
        public DSP.EQ[,] mastereqarray = new DSP.EQ[NROFINPCHAN, NROFMASTEREQ] {

            {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
                new DSP.EQ()},
            {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
                    new DSP.EQ()}};
        public DSP.EQ[,] graphicseqarray = new DSP.EQ[NROFINPCHAN, NROFGRAPHICSEQ] {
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
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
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
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
                        new DSP.EQ(),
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
        /// One graphic EQ object per input; the constructor sets each quality to 3, the same 3 it
        /// passes for every band of graphicseqarray.
        /// </summary>
        public DSP.MGRAPHICSEQ[] graphiceq = { new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0) };
        public DSP.MDELAY[] masterdelay = new DSP.MDELAY[NROFINPCHAN];


        public DSP.EQ[,] channeleqarray = new DSP.EQ[NROFOUTCHAN, NROFCHANNELEQ] {
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                };

        public DSP.EQ[,] linearrayeqarray = new DSP.EQ[NROFOUTCHAN, NROFLINEARRAYEQ] {
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                    {new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
                };
        
         public DSP.MDELAY[] linearraydelay = new DSP.MDELAY[NROFOUTCHAN];
         public DSP.MROUTING[] routing = new DSP.MROUTING[NROFOUTCHAN];
         public DSP.MDELAY[] channeldelay = new DSP.MDELAY[NROFOUTCHAN];
        public DSP.XOVER[] xoverarray =new DSP.XOVER[NROFOUTCHAN] {
            new DSP.XOVER(), new DSP.XOVER(), new DSP.XOVER(), new DSP.XOVER(), new DSP.XOVER(), new DSP.XOVER()
        };
         public DSP.MDYNAMICS[] dynamicsarray = new DSP.MDYNAMICS[NROFOUTCHAN];
         public DSP.FIRPARAMETER[] firparameter = new DSP.FIRPARAMETER[NROFOUTCHAN];

         public int[] firbypass = new int[NROFOUTCHAN];

        public string[] description = new string[NROFOUTCHAN] { "", "", "", "", "", "" };
        public int[] mute = new int[NROFOUTCHAN];
        public float[] level = new float[NROFOUTCHAN];
        public string[] amplifier = new string[NROFOUTCHAN] { "", "", "", "", "", "" };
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

        public float delaytemp = 20.0f;
         public int delaytempID;

         public int[] firID = new int[NROFOUTCHAN];

         #endregion

        #region CONSTRUCTOR

        public DEVICE()
        {
            #region DSP Device constructor
            float[] centerfrequency = new float[NROFGRAPHICSEQ] {20.0f,25.0f,31.5f,40.0f,50.0f,63.0f,80.0f,100.0f,125.0f,160.0f,200.0f,250.0f,315.0f,400.0f,500.0f,630.0f,800.0f,
                                                1000.0f,1250.0f,1600.0f,2000.0f,2500.0f,3150.0f,4000.0f,5000.0f,6300.0f,8000.0f,10000.0f,12500.0f,16000.0f,20000.0f};
            // Gives the request object a 4096-byte block of unmanaged memory in lParam;
            // Marshal.AllocHGlobal does not zero it.
            mr.lParam = Marshal.AllocHGlobal(4096);

            double log1000 = 0;
            // With ln 1000, the loops below write 20 * 1000^(k/n) as an exponential, spacing bands
            // evenly on a log scale above 20 Hz.
            log1000 = Math.Log((double)1000);

            for (int i = 0; i < NROFINPCHAN; i++)
            {
                for (int j = 0; j < NROFMASTEREQ; j++)
                {
                    // Band j sits at 20 * 1000^((j+1)/11) Hz: j=0 gives about 37.5 Hz and j=9
                    // about 10.7 kHz. The ten bands therefore fall strictly between 20 Hz and 20
                    // kHz, which would only be reached at j=10.
                    float f = (float)(20 * Math.Exp(((double)(j + 1)) * log1000 / 11));
                    mastereqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, f, 0.0f, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }

                for (int j = 0; j < NROFGRAPHICSEQ; j++)
                {
                    // Graphic bands take the fixed centre table rather than a formula, so band 0
                    // is 20 Hz and band 30 is 20 kHz.
                    float f = centerfrequency[j];
                    graphicseqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, f, 0.0f, 3.0f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }

                // Each input delay starts bypassed, at 0, in milliseconds.
                masterdelay[i].bypass = true;
                masterdelay[i].delayvalue = 0;
                masterdelay[i].unit = DSP.DELAYUNIT.MS;

                graphiceq[i].quality = 3;
            }

            for (int i = 0; i < NROFOUTCHAN; i++)
            {
                for (int j = 0; j < NROFLINEARRAYEQ; j++)
                {
                    // Same spacing with five bands and divisor 6: about 63 Hz for j=0, up to about
                    // 6.3 kHz for j=4.
                    float f = (float)(20 * Math.Exp(((double)(j + 1)) * log1000 / 6));
                    linearrayeqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, f, 0.0f, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }

                for (int j = 0; j < NROFOUTCHAN; j++)
                {
                    // Divisor 7 over six bands: about 54 Hz for j=0, up to about 7.5 kHz for j=5.
                    float f = (float)(20 * Math.Exp(((double)(j + 1)) * log1000 / 7));
                    channeleqarray[i, j].Parameter(samplerate, false, DSP.FILTERTYPES.PEQ, f, 0.0f, 0.7f, DSP.SLOPE_TYPES.NULL_SLOPE);
                }

                // Both corner frequencies are written before Parameter runs, because it receives
                // this same xoverex by reference: high-pass at 20 Hz, low-pass at 20 kHz.
                xoverarray[i].xoverex.xover.hipass.freq = (float)20.0;
                xoverarray[i].xoverex.xover.lopass.freq = (float)20000.0;
                xoverarray[i].Parameter(samplerate, ref xoverarray[i].xoverex);

                // Each output's FIR header gets a new 41-character buffer.
                firparameter[i].firheader.header = new char[41];
                model[i] = "No Speaker";
                nrofspk[i] = 1;
                // This text matches ampinfo[0] as set below: name Default, 39 dB gain.
                amplifier[i] = "Default (39 dB)";
            }
            configuration.devicetype = configuration.revision = "-";
            ampinfo[0].gain = 39;
            ampinfo[0].name = "Default";
            ampinfo[0].brand = -1;

            #endregion
        }
        #endregion

    }
}
