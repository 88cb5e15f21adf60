/*
 * Holds the state of one device with one input and one output channel: fixed band and preset
 * counts, parameter records, per-channel EQ, delay, routing, crossover and dynamics data, and
 * values such as mute, level and amplifier gain. The constructor creates the nested arrays inside
 * those records, which would otherwise be null, and reserves a 4096-byte unmanaged block for the
 * request's lParam. CopyFromByteArray and CopyToByteArray convert between byte buffers and
 * marshalled structures through a temporary unmanaged block. BIT reads and writes packed flags
 * most-significant bit first and formats the set bits as 1-based ranges.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    public class DEVICE
    {
        /// <summary>
        /// NROFMASTEREQ, NROFGRAPHICSEQ, NROFCHANNELEQ and NROFLINEARRAYEQ give the band dimension
        /// of the matching EQ arrays below. PRMSIZE sizes each config and job prm buffer and the
        /// ampinfo array.
        /// </summary>
        public const int NR_OF_GPIS = 2;
        public const int NROFINPCHAN = 1;
        public const int NROFOUTCHAN = 1;
        public const int NROFMASTEREQ = 10;
        public const int NROFCHANNELEQ = 6;
        public const int NROFLINEARRAYEQ = 5;
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;
        public const int NROFUSERPRESET = 30;
        public const int NROFFACTPRESET = 2;
        public const int PRMSIZE = 64;

        public struct AMPINFO
        {
            public float gain;
            public string name;
            public int brand;
        };

        public RCM28DSPUINET.Main mainwindow;

        public Int64 hdev;
        public UI ui;

        public MREQUEST mr;
        public DEVICESETTING devicesetting;
        public MCONFIGURATIONDLGDATA configuration;
        public MSUPERVISIONDLGDATA supervision;
        public SWEEPPARAMETER sweep;
        public MSUPERMETER_READING supermeter_reading;

        public MDANTE_DEVICE_CLOCK_STATUS clockstatus;
        public MDANTE_DEVICE_STATUS devicestatus;

        public MSWEEPRESULT sweepresult;

        public DANTESUBSCRIPTION[] dantesubscription = new DANTESUBSCRIPTION[1];

        public int fingerprint;
        public string loadedpreset = "-";
        public string presettitle = "-";
        public string objectname = "DSPControllerUI";
        public StringBuilder sb = new StringBuilder("");
        private double samplerate = 48000;

        /// <summary>
        /// These arrays hold one entry per output channel. model and nrofspk get their defaults in
        /// the constructor's output loop.
        /// </summary>
        public string[] speaker = new string[] { ",1" };
        public string[] model = new string[1];
        public int[] nrofspk = new int[1];
        public double[] GrilleToMicrophone = new double[] { 1 };
        public double[] AcousticCenterToGrille = new double[1];
        public double[] Grille = new double[] { 1 };

        public enum BRAND
        {
            NEUTRAL = 0,
            GALLADEX = 1,
            EV = 2
        };
        public BRAND brand;
        public AMPINFO[] ampinfo = new AMPINFO[PRMSIZE];

        // DSP data
        public DSP.EQ[,] mastereqarray = new DSP.EQ[1, NROFMASTEREQ] { { new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ() } };
        /// <summary>
        /// Each EQ array is indexed [channel, band] with a single channel. Every band slot holds
        /// its own new DSP.EQ, so any band can be indexed without creating it first.
        /// </summary>
        public DSP.EQ[,] graphicseqarray = new DSP.EQ[1, NROFGRAPHICSEQ] { { new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ() } };
        /// <summary>
        /// MGRAPHICSEQ(0) is used rather than the default value so that v, bypass and dummy already
        /// exist at their fixed lengths.
        /// </summary>
        public DSP.MGRAPHICSEQ[] graphiceq = new DSP.MGRAPHICSEQ[] { new DSP.MGRAPHICSEQ(0) };
        public DSP.MDELAY[] masterdelay = new DSP.MDELAY[1];
        public DSP.EQ[,] channeleqarray = new DSP.EQ[1, NROFCHANNELEQ] { { new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ() } };
        public DSP.EQ[,] linearrayeqarray = new DSP.EQ[1, NROFLINEARRAYEQ] { { new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ(), new DSP.EQ() } };
        public DSP.MDELAY[] linearraydelay = new DSP.MDELAY[1];
        public DSP.MROUTING[] routing = new DSP.MROUTING[1];
        public DSP.MDELAY[] outputdelay = new DSP.MDELAY[1];
        public DSP.XOVER[] xoverarray = new DSP.XOVER[] { new DSP.XOVER() };
        public DSP.MDYNAMICS[] dynamicsarray = new DSP.MDYNAMICS[1];
        public DSP.MFIRPARAMETER[] firparameter = new DSP.MFIRPARAMETER[1];
        public int[] firbypass = new int[1];
        // Read by the plot and EQ views borrowed from 011 (one channel here, as in the arrays above).
        public int nrofchannels = 1;
        public DSP.AsymmetricEQ[,] asymmetriceqarray = new DSP.AsymmetricEQ[,] { { new DSP.AsymmetricEQ(), new DSP.AsymmetricEQ() } };
        public int[] arraypolarity = new int[1];
        public float[] arraytrim = new float[1];

        // gui data
        public string[] description = new string[] { "" };

        /// <summary>
        /// mute, level and the amplifier fields hold one entry per channel, matching the
        /// single-channel arrays above.
        /// </summary>
        public int[] mute = new int[1] { 0 };
        public float[] level = new float[1] { 0 };

        public string[] amplifier = new string[] { "" };
        public int[] amplifierid = new int[1] { 0 };
        public float[] amplifiergain = new float[1] { 0 };
        public int[] amplifiergainID = new int[1] { 0 };

        public byte[][] configled = new byte[][] { new byte[1] };
        /// <summary>
        /// gpicfg and gpocfg hold four entries, and rxjobs and txjobs hold five. The constructor
        /// loops use the literal counts 4 and 5, so the loops and these initializers must change
        /// together.
        /// </summary>
        public GPICFG[] gpicfg = new GPICFG[] { new GPICFG(), new GPICFG(), new GPICFG(), new GPICFG() };
        public RXJOB[] rxjobs = new RXJOB[] { new RXJOB(), new RXJOB(), new RXJOB(), new RXJOB(), new RXJOB() };
        public GPOCFG[] gpocfg = new GPOCFG[] { new GPOCFG(), new GPOCFG(), new GPOCFG(), new GPOCFG() };
        public TXJOB[] txjobs = new TXJOB[] { new TXJOB(), new TXJOB(), new TXJOB(), new TXJOB(), new TXJOB() };
        public int dcmsid;
        public int dcmsidID;
        public int dcmsmask;
        public int dcmsmaskID;
        public int dcmsmode;
        public int dcmsmodeID;
        public int editid;
        public float delaytemp;
        public int delaytempID;
        public int[] firID = new int[1] { 0 };

        public DEVICE()
        {
            ui = new UI();

            dantesubscription[0].label = "";

            mr = new MREQUEST();

            // The ic and oc arrays are created here with one entry each; the input and output
            // loops below then give each entry an empty name.
            devicesetting.ic = new INPUTCHANSETTING[1];
            devicesetting.oc = new OUTPUTCHANSETTING[1];
            devicesetting.name = "";

            supervision = new MSUPERVISIONDLGDATA();
            supervision.devicedetect = new byte[3];
            supervision.logging = new byte[3];
            supervision.inputdetect = new INPUTSTATEFLAGS[1];
            supervision.outputdetect = new OUTPUTSTATEFLAGS[1];

            supermeter_reading.device.stateflag = new byte[3];
            supermeter_reading.device.gpi = new byte[1];
            supermeter_reading.device.gpo = new byte[1];
            supermeter_reading.device.amp_lcd = new LCDLINE[2];
            supermeter_reading.device.amp_lcd[0].b = new byte[NROFUSERPRESET];
            supermeter_reading.device.amp_lcd[1].b = new byte[NROFUSERPRESET];
            supermeter_reading.device.amp_led.brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log = new byte[2];


            // Each config and job entry gets a PRMSIZE-byte prm buffer.
            for (int i = 0; i < 4; ++i)
            {
                gpicfg[i].prm = new byte[PRMSIZE];
                gpocfg[i].prm = new byte[PRMSIZE];
            }

            for (int i = 0; i < 5; ++i)
            {
                rxjobs[i].prm = new byte[PRMSIZE];
                txjobs[i].prm = new byte[PRMSIZE];
            }

            // lParam points at 4096 bytes from Marshal.AllocHGlobal. The garbage collector does
            // not reclaim this unmanaged memory, and it is allocated once per DEVICE.
            mr.lParam = Marshal.AllocHGlobal(4096);

            // sweepresult.r has two entries, but the input loop runs NROFINPCHAN (1) times. Only
            // r[0] gets the two 150-point MUI arrays, so r[1] keeps null arrays.
            sweepresult.r = new SWEEPRESULTVALUES[2];

            supermeter_reading.input = new MINPUT[1];

            // inputs
            for(uint i1=0;i1<NROFINPCHAN;i1++)
            {
                supermeter_reading.input[i1].stateflags = new byte[1];
                sweepresult.r[i1].measpts = new MUI[150];
                sweepresult.r[i1].refmeaspts = new MUI[150];
                for (int a = 0; a < 150; ++a) sweepresult.r[i1].measpts[a] = new MUI();
                for (int a = 0; a < 150; ++a) sweepresult.r[i1].refmeaspts[a] = new MUI();
                devicesetting.ic[i1].name = "";
                supervision.inputdetect[i1].flags = new byte[1];
            }

            // outputs
            supermeter_reading.output = new MOUTPUT[1];
            // This loop runs once, matching the one-element output arrays. It sets the FIR header
            // buffer to 41 chars, model to "No Speaker" and amplifier gain to 35.0.
            for (uint i1 = 0; i1 < 1; i1++)
            {
                supermeter_reading.output[i1].stateflags = new byte[3];
                supermeter_reading.output[i1].clipflags = new byte[3];
                devicesetting.oc[i1].name = "";
                devicesetting.oc[i1].loadrange = new LOADRANGE();
                supervision.outputdetect[i1].flags = new byte[3];
                firparameter[i1].header.header = new char[41];
                model[i1] = "No Speaker";
                nrofspk[i1] = 0;
                amplifiergain[i1] = 35.0f;
            }

            // The chained assignment sets both devicetype and revision to "-".
            configuration.devicetype = configuration.revision = "-";
            configuration.ip = new byte[4];
            configuration.mac = new byte[6];
            configuration.gpi = new byte[1];
            devicestatus.interfacedata = new MDANTE_INTERFACE_STATUS[2];
        }

        /// <summary>
        /// The size comes from Marshal.SizeOf(T). That many leading bytes of Source go into a
        /// temporary unmanaged block, which PtrToStructure reads before the block is freed. Source
        /// must be at least that long; any extra bytes are ignored.
        /// </summary>
        public static T CopyFromByteArray<T>(byte[] Source) {
            int titan = Marshal.SizeOf(typeof(T));
            IntPtr intPtr = Marshal.AllocHGlobal(titan);
            Marshal.Copy(Source, 0, intPtr, titan);
            T Dest = (T)Marshal.PtrToStructure(intPtr, typeof(T));
            Marshal.FreeHGlobal(intPtr);
            return Dest;
        }

        /// <summary>
        /// The size comes from Source's runtime type, not from T. The bytes are written into Dest
        /// starting at index 0, so Dest must hold at least that many; bytes beyond the written
        /// length are left untouched.
        /// </summary>
        public static void CopyToByteArray<T>(object Source, byte[] Dest) {
            int titan = Marshal.SizeOf(Source);
            IntPtr intPtr = Marshal.AllocHGlobal(titan);
            // fDeleteOld is false, as freshly allocated memory holds no old contents to free.
            Marshal.StructureToPtr(Source, intPtr, false);
            Marshal.Copy(intPtr, Dest, 0, titan);
            Marshal.FreeHGlobal(intPtr);
        }

        public static System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
    }

    class BIT
    {
        /// <summary>
        /// Bit 0 of each byte is its most significant bit, 0x80.
        /// </summary>
        private static byte[] bitmasktable = new byte[] { 0x80, 0x40, 0x20, 0x10, 0x8, 0x4, 0x2, 0x1 };

        /// <summary>
        /// idx&gt;&gt;3 selects the byte and idx&amp;7 selects the mask; for example, idx 10 reads
        /// byte 1 with mask 0x20. A null buffer reads as false.
        /// </summary>
        static public bool getonebit(ref byte[] bf, int idx)
        {
            if (bf == null) return false;
            int offset = idx >> 3;
            return !((bf[offset] & bitmasktable[idx & 7]) == 0);
        }
        /// <summary>sets/clears a bit in a byte array: 8 bits = no. of bytes * 8</summary>
        /// <param name="bf">byte buffer</param>
        /// <param name="idx">bit index</param>
        /// <param name="set">true = set, false = clears the bit</param>
        static public void setonebit(ref byte[] bf, int idx, bool set)
        {
            // Clearing ANDs the byte with the inverted mask, cast back to byte.
            int offset = idx >> 3;
            if (set)
                bf[offset] |= bitmasktable[idx & 7];
            else
                bf[offset] &= (byte)~bitmasktable[idx & 7];
        }

        /// <summary>
        /// Returns the index of the lowest set bit below len, or -1 if none is set.
        /// </summary>
        static public int findonebitset(ref byte[] bf, int len)
        {
            for (int i = 0; i < len; i++)
            {
                if (getonebit(ref bf, i))
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Formats the set bits among the first len as comma-separated 1-based numbers and ranges.
        /// For example, bits 0, 1, 2 and 5 of len 8 give "1-3,6".
        /// </summary>
        static public string ToString(ref byte[] bf, int len)
        {
            string s = "";
            int begin = -1;
            int count = 0;
            int setcount = 0;
            for (int i = 0; i < len; i++)
            {
                if (getonebit(ref bf, i))
                {
                    if (begin < 0)
                    {
                        begin = i;
                        if (s.Length > 0)
                            s += ",";
                        s += (i + 1).ToString();
                    }
                    else
                    {
                        ++count;
                    }
                    ++setcount;
                }
                else if (begin > -1)
                {
                    // Clear bit i closes a run whose last set bit is i−1, which is i in 1-based
                    // numbering. A single set bit leaves count at 0 and prints alone.
                    if (count > 0)
                        s = s + "-" + i.ToString();
                    count = 0;
                    begin = -1;
                }
            }
            // A run still open at the end closes with len, the 1-based number of the last bit.
            if (begin > -1 && count > 0)
                s = s + "-" + len.ToString();
            // When no bit is set the result is "NONE", and when all len bits are set it is "ALL";
            // both replace the range string.
            if (setcount == 0)
                s = "NONE";
            else if (setcount == len)
                s = "ALL";

            return s;
        }
    }
}
