/*
 * Keeps the in-memory state of one device as seen by the UI: settings, EQ banks, delays, routing,
 * supervision, metering, sweep and network status, with each per-channel array sized for one
 * channel. The constructor gives the nested arrays inside these structures fixed sizes, so that
 * later code and marshalling find buffers of the expected lengths. Two static helpers move a
 * structure to or from a byte buffer through a temporary block of unmanaged memory.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using DSP;

namespace DSPControllerUI
{
    public class DEVICE
    {
        public ALSALIX.Main mainwindow;
        public long hdev;
        public UI ui = new UI();
        public static ASCIIEncoding enc = new ASCIIEncoding();
        public MLOADDLGDATA load = new MLOADDLGDATA();
        public MREQUEST mr = new MREQUEST();
        public int breakin;
        public int nrofchannels = 1;
        public MINPUTSOURCE_DATA inputsource_data = new MINPUTSOURCE_DATA();
        public MDEVICESETTING devicesetting;
        public MSELECTION[] selection = new MSELECTION[1];
        public MCONFIGURATIONDLGDATA configuration;
        public MSUPERVISIONDLGDATA supervision = new MSUPERVISIONDLGDATA();
        public MSUPERMETER_READING supermeter_reading;
        public MDANTE_DEVICE_CLOCK_STATUS clockstatus;
        public MDANTE_DEVICE_STATUS devicestatus = new MDANTE_DEVICE_STATUS();
        public MSWEEPRESULT sweepresult = new MSWEEPRESULT();
        public DANTESUBSCRIPTION[] dantesubscription = new DANTESUBSCRIPTION[1];
        public int fingerprint;
        public bool tgx;
        public string[] tgxchannellabel = { "CHANNEL A"};
        public string[] tgxchannelshortlabel = { "A"};
        public string[] ipxchannellabel = { "CHANNEL 1"};
        /// <summary>
        /// 20 labels in order: 8 analog, 4 AES and 8 network inputs, matching NROFINPSRCS.
        /// </summary>
        public string[] inputlabel = { "ANL1", "ANL2", "ANL3", "ANL4", "ANL5", "ANL6", "ANL7", "ANL8", "AES1", "AES2" ,"AES3","AES4", "NET1", "NET2", "NET3", "NET4", "NET5", "NET6", "NET7", "NET8" };
        public string loadedpreset="-";
        public string presettitle = "-";
        public string objectname = "DSPControllerUI";
        public StringBuilder sb = new StringBuilder("");
        double samplerate = 48000;

        /// <summary>
        /// These per-channel arrays hold one entry each, matching NROFOUTCHAN.
        /// </summary>
        public string[] speaker = { ",1"};
        public string[] model = new string[1];
        public int[] nrofspk = new int[1];
        public double[] GrilleToMicrophone = { 1.0 };
        public double[] AcousticCenterToGrille = new double[1];
        public double[] Grille = { 1.0 };


        public enum BRAND { NEUTRAL=0, GALLADEX, EV };
        public struct AMPINFO
        {
            public float gain;
            public string name;
            public int brand;
        };
        public BRAND brand;
        /// <summary>
        /// May use PRMSIZE before its declaration because a const is resolved at compile time;
        /// gives 64 entries.
        /// </summary>
        public AMPINFO[] ampinfo = new AMPINFO[PRMSIZE];
        public const int NR_OF_GPIS = 2;
        public const int NROFANALOGINP = 8;
        public const int NROFAESINP = 4;
        public const int NROFOMNEOINP = 8;
        /// <summary>
        /// Equals NROFANALOGINP + NROFAESINP + NROFOMNEOINP, 8 + 4 + 8.
        /// </summary>
        public const int NROFINPSRCS = 20;
        public const int NROFINPCHAN = 1;
        public const int NROFOUTCHAN = 1;
        public const int NROFMASTEREQ = 10;
        public const int NROFASYMMETRICEQ = 2;
        public const int NROFCHANNELEQ = 10;
        public const int NROFLINEARRAYEQ = 5;
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;
        public const int NROFUSERPRESET = 20;
        public const int NROFFACTPRESET = 1;
        /// <summary>
        /// One row of NROFMASTEREQ (10) filters; the literal's shape is kept in step with the
        /// constant by hand.
        /// </summary>
        public DSP.EQ[,] mastereqarray = new DSP.EQ[,]
        {
            {
                new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ()
            }
        };
        public DSP.AsymmetricEQ[,] asymmetriceqarray = new DSP.AsymmetricEQ[,]
        {
            { new DSP.AsymmetricEQ(), new DSP.AsymmetricEQ() }
        };
        /// <summary>
        /// One row of 31 entries, one per NROFGRAPHICSEQ band.
        /// </summary>
        public DSP.EQ[,] graphicseqarray = new DSP.EQ[,]
        {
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
        /// Built with the int constructor so its arrays exist; a default MGRAPHICSEQ would leave
        /// them null.
        /// </summary>
        public DSP.MGRAPHICSEQ[] graphiceq = { new DSP.MGRAPHICSEQ(0) };
	    public DSP.MDELAY[] masterdelay = new DSP.MDELAY[1];
        /// <summary>
        /// One row of NROFCHANNELEQ (10) filters, written out in the literal.
        /// </summary>
        public DSP.EQ[,] channeleqarray = new DSP.EQ[,]
        {
            {
                new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(),
                new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ()
            }
        };
        /// <summary>
        /// One row of NROFLINEARRAYEQ (5) filters.
        /// </summary>
        public DSP.EQ[,] linearrayeqarray = new DSP.EQ[,]
        {
            { new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ() }
        };
        public DSP.MDELAY[] linearraydelay = new DSP.MDELAY[1];
        public DSP.MROUTING[] routing = new DSP.MROUTING[1];
        public DSP.MDELAY[] outputdelay = new DSP.MDELAY[1];
        public DSP.XOVER[] xoverarray = { new DSP.XOVER() };
        public int xoverlinkAB;
        public DSP.MDYNAMICS[] dynamicsarray = new DSP.MDYNAMICS[1];
        public DSP.MFIRPARAMETER[] firparameter = new DSP.MFIRPARAMETER[1];
        public int[] firbypass = new int[1];
        public String[] description = { "" };
        public int[] mute = new int[1];
        public float[] level = new float[1];
        public int[] arraypolarity = new int[1];
        public float[] arraytrim = new float[1];
        public String[] amplifier = { "" };
        public int[] amplifierid = new int[1];
        public float[] amplifiergain = new float[1];
        public int[] amplifiergainID = new int[1];
        public byte[][] configled = { new byte[1] };

        /// <summary>
        /// Length of each prm buffer the constructor gives the GPI, GPO, receive and transmit job
        /// entries.
        /// </summary>
        public const int PRMSIZE = 64;
        /// <summary>
        /// Four entries; the constructor loop bounded by 4 fills their prm buffers, so both must
        /// change together.
        /// </summary>
        public GPICFG[] gpicfg = new GPICFG[4]
        {
            new GPICFG(),
            new GPICFG(),
            new GPICFG(),
            new GPICFG()
        };
        /// <summary>
        /// Five entries, matching the constructor loop bounded by 5 that also fills txjobs.
        /// </summary>
        public RXJOB[] rxjobs = new RXJOB[5]
        {
            new RXJOB(),
            new RXJOB(),
            new RXJOB(),
            new RXJOB(),
            new RXJOB()
        };

        public GPOCFG[] gpocfg = new GPOCFG[4]
        {
            new GPOCFG(),
            new GPOCFG(),
            new GPOCFG(),
            new GPOCFG()
        };
        public TXJOB[] txjobs = new TXJOB[5]
        {
            new TXJOB(),
            new TXJOB(),
            new TXJOB(),
            new TXJOB(),
            new TXJOB()
        };
        public int dcmsid;
        public int dcmsidID;
        public int dcmsmask;
        public int dcmsmaskID;
        public int dcmsmode;
        public int dcmsmodeID;

        public int editid;
        public float delaytemp;
        public int delaytempID;
        public int[] firID=new int[1];


        /// <summary>
        /// Copies Marshal.SizeOf(T) bytes starting at idx into unmanaged memory and rebuilds a T
        /// from them. For a 136-byte MGRAPHICSEQ read at idx 10, Source needs at least 146 bytes,
        /// or Marshal.Copy throws. The finally block frees the buffer even when copying or
        /// conversion fails.
        /// </summary>
        public static T CopyFromByteArray<T>(byte[] Source, int idx = 0)
        {
            int size = Marshal.SizeOf(typeof(T));
            IntPtr mem = Marshal.AllocHGlobal(size);
            try
            {
                Marshal.Copy(Source, idx, mem, size);
                return (T)Marshal.PtrToStructure(mem, typeof(T));
            }
            finally
            {
                Marshal.FreeHGlobal(mem);
            }
        }
        /// <summary>
        /// The size comes from the runtime object Source, not from T. Dest must have room for idx
        /// plus that size.
        /// </summary>
        public static void CopyToByteArray<T>(object Source, byte[] Dest, int idx = 0)
        {
            int size = Marshal.SizeOf(Source);
            IntPtr mem = Marshal.AllocHGlobal(size);
            try
            {
                // false because the freshly allocated block holds no earlier structure whose
                // contents would need releasing.
                Marshal.StructureToPtr(Source, mem, false);
                Marshal.Copy(mem, Dest, idx, size);
            }
            finally
            {
                Marshal.FreeHGlobal(mem);
            }
        }
        /// <summary>
        /// Gives every nested array inside the structure fields its fixed size and sets strings to
        /// "" so none is left null. Loop bounds of 1 stand for the single channel the per-channel
        /// arrays hold.
        /// </summary>
        public DEVICE()
        {
            devicesetting.name = "";
            for (int i = 0; i < 1; i++)
            {
                dantesubscription[i].label = "";
            }
            devicesetting.oc = new MCHANNELSETTING[1];
            supervision.devicedetect = new byte[3];
            inputsource_data.ds = 0;
            devicesetting.amp_gain = new float[1];
            devicesetting.input.source_check = new byte[3];
            // Source trims and labels get one slot per input source, 20 in all.
            devicesetting.input.source_trim = new float[NROFINPSRCS];
            devicesetting.input.source_label = new MSOURCELABEL[NROFINPSRCS];
            for (int i = 0; i < NROFINPSRCS; i++)
            {
                // Each label starts empty rather than null.
                devicesetting.input.source_label[i].str = "";
            }

            inputsource_data.source_trim = new float[NROFINPSRCS];
            inputsource_data.source_label = new MSOURCELABEL[NROFINPSRCS];
            for (int i = 0; i < NROFINPSRCS; i++)
            {
                inputsource_data.source_label[i].str = "";
            }
            inputsource_data.vu = new float[NROFINPSRCS];
            inputsource_data.failoverstate=new byte[1];
            inputsource_data.selection = new MSELECTION[1];
            inputsource_data.failovertime = new float[1];
            inputsource_data.fallbacktime = new float[1];
            inputsource_data.failovermode = new byte[1];
            inputsource_data.pilotfreq = new float[20];
            inputsource_data.pilotthresh = new float[20];
            inputsource_data.pilotcheck = new byte[3];
            inputsource_data.pilotdetect = new byte[3];
            inputsource_data.interfacecheck = new byte[3];
            inputsource_data.interfacefail = new byte[3];
            supervision.logging = new byte[3];
            supervision.inputdetect = new INPUTSTATEFLAGS[1];
            supervision.outputdetect = new OUTPUTSTATEFLAGS[1];
            supermeter_reading.device.stateflag = new byte[3];
            supermeter_reading.device.gpi = new byte[1];
            supermeter_reading.device.gpo = new byte[1];
            supermeter_reading.device.amp_lcd = new LCDLINE[2];
            // Two LCD lines of 30 bytes each.
            supermeter_reading.device.amp_lcd[0].b = new byte[30];
            supermeter_reading.device.amp_lcd[1].b = new byte[30];
            supermeter_reading.device.amp_led.brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log = new byte[2];

            // Bound 4 covers both gpicfg and gpocfg, which have four entries each.
            for (int i = 0; i < 4; i++)
            {
                gpicfg[i].prm = new byte[PRMSIZE];
                gpocfg[i].prm = new byte[PRMSIZE];
            }
            // Bound 5 covers both rxjobs and txjobs.
            for (int i = 0; i < 5; i++)
            {
                rxjobs[i].prm = new byte[PRMSIZE];
                txjobs[i].prm = new byte[PRMSIZE];
            }
            // The standard one-third-octave centre frequencies from 20 Hz to 20 kHz; 31 entries,
            // one per NROFGRAPHICSEQ band, so indexing by pt below stays in range.
            float[] centers = {20,25,31.5f,40,50,63,80,100,125,160,200,250,315,400,500,630,800,1000,1250,1600,2000,2500,3150,4000,
                5000,6300,8000,10000,12500,16000,20000};

            // 4096 bytes of unmanaged memory that the garbage collector does not reclaim; it is
            // released only through Marshal.FreeHGlobal.
            mr.lParam = Marshal.AllocHGlobal(4096);
            double lnbandwidth = Math.Log(1000.0);
            sweepresult.scr = new MSWEEPCHANNELRESULT[1];
            for (int chan = 0; chan < 1; chan++)
            {
                sweepresult.scr[chan] = new MSWEEPCHANNELRESULT();
                // Measured and reference results each get 150 points, and every point is filled
                // with a new MUI so no entry is null.
                sweepresult.scr[chan].smr.measpts = new MUI[150];
                sweepresult.scr[chan].refsmr.measpts = new MUI[150];
                for (int m = 0; m < 150; m++)
                {
                    sweepresult.scr[chan].smr.measpts[m] = new MUI();
                }
                for (int m = 0; m < 150; m++)
                {
                    sweepresult.scr[chan].refsmr.measpts[m] = new MUI();
                }
                devicesetting.oc[chan].name = "";
                supervision.inputdetect[chan].flags = new byte[1];
                for (int pt = 0; pt < 10; pt++)
                {
                    double hz = Math.Exp((pt + 1) * lnbandwidth / (NROFCHANNELEQ + 1));
                }
                for (int pt = 0; pt < NROFGRAPHICSEQ; pt++)
                {
                    float freq = centers[pt];
                }
            }

            // One output entry, filled by the loop that follows.
            supermeter_reading.output = new MOUTPUT[1];
            for (int chan = 0; chan < 1; chan++)
            {
                supermeter_reading.output[chan].stateflags = new byte[3];
                devicesetting.oc[chan].name = "";
                // Each output channel gets a fresh load range object.
                devicesetting.oc[chan].loadrange = new MLOADRANGE();
                supervision.outputdetect[chan].flags = new byte[3];

                for (int pt = 0; pt < NROFLINEARRAYEQ; pt++)
                {
                    double hz = Math.Exp((pt + 1) * lnbandwidth / (NROFLINEARRAYEQ + 1));
                }
                for (int pt = 0; pt < NROFMASTEREQ; pt++)
                {
                    double hz = Math.Exp((pt + 1) * lnbandwidth / (NROFMASTEREQ + 1));
                }

                // A fixed 41-character header buffer.
                firparameter[chan].header.header = new char[41];
                // Defaults until a speaker is set up: no model, zero speakers, amplifier gain 35.
                model[chan] = "No Speaker";
                nrofspk[chan] = 0;
                amplifiergain[chan] = 35;
            }
            configuration.ds = 0;
            // The chained assignment sets both revision and devicetype to "-".
            configuration.devicetype=configuration.revision = "-";
            // Four bytes for an IPv4 address and six for a MAC address.
            configuration.ip = new byte[4];
            configuration.mac = new byte[6];
            configuration.gpi = new byte[1];
            // Status for two network interfaces.
            devicestatus.interfacedata = new MDANTE_INTERFACE_STATUS[2];
        }
   }
}
