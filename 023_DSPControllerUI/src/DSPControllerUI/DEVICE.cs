/*
 * Holds the state the controller UI keeps for one device: settings, metering, supervision, sweep
 * data and per-channel DSP blocks, mostly as eight-entry arrays. Field initializers build the
 * filter grids and label tables, and the constructor then fills the nested arrays inside
 * struct-typed records so later code can index them directly. Two static helpers move
 * marshal-compatible structures between byte arrays and managed values through a temporary
 * unmanaged buffer. The constructor's order matters in one place: the supermeter output array must
 * be final before its per-channel state flags are set.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using SolreNor;


namespace DSPControllerUI
{
    public class DEVICE
    {
        /// <summary>
        /// Implicit values run 0, 1, 2 in declaration order, so inserting a member renumbers those
        /// after it; AMPINFO.brand is a plain int rather than this enum.
        /// </summary>
        public enum BRAND
        {
            NEUTRAL,
            GALLADEX,
            EV
        }

        public struct AMPINFO
        {
            public float gain;
            public string name;

            /// <summary>
            /// Held as an int, so it can carry values outside the BRAND members; cast with care.
            /// </summary>
            public int brand;
        }

        public Main mainwindow;
        public long hdev;


        public UI ui;
        public bool advanced;

        public MLOADDLGDATA load;
        public MREQUEST mr;

        public int breakin;

        // metering 
        public int nrofchannels;
        /// <summary>
        /// Input sources are split into two records: this one carries configuration and status
        /// arrays, the _VU one only the live level array, each sized to NROFINPSRCS by the
        /// constructor.
        /// </summary>
        public MINPUTSOURCE_DATA inputsource_data;
        public MINPUTSOURCE_DATA_VU inputsource_data_vu;

        /// <summary>
        /// The constructor assigns into devicesetting without ever calling new, so MDEVICESETTING
        /// must be a value type; copying it copies the record, but the arrays inside stay shared
        /// between the copies.
        /// </summary>
        public MDEVICESETTING devicesetting;

        /// <summary>
        /// Eight entries, allocated in the constructor.
        /// </summary>
        public MSELECTION[] selection;

        /// <summary>
        /// configuration and supermeter_reading are also filled member by member without new, while
        /// clockstatus is not touched by the constructor and keeps its default value.
        /// </summary>
        public MCONFIGURATIONDLGDATA configuration;
        public MSUPERVISIONDLGDATA supervision;
        public MSUPERMETER_READING supermeter_reading;
        public MDANTE_DEVICE_CLOCK_STATUS clockstatus;
        public MDANTE_DEVICE_STATUS devicestatus;

        /// <summary>
        /// One reference and one measured sweep per channel; each gets a measpts array of
        /// NR_OF_GLOBAL_CHECK_ENTRIES points in the constructor.
        /// </summary>
        public MREFERENCESWEEP[] referencesweep;
        public MMEASUREDSWEEP[] measuredsweep;

        public DANTESUBSCRIPTION[] dantesubscription;

        public int fingerprint;
        public bool tgx;
        // Read by the dynamics and FIR views (BELLEVEL channel labels when true); nothing in this plug-in sets it.
        public bool bellevel;

        // labels
        public string[] tgxchannellabel =
        {
		    "CHANNEL A","CHANNEL B","CHANNEL C","CHANNEL D", "CHANNEL E","CHANNEL F","CHANNEL G","CHANNEL H"
	    };
        /// <summary>
        /// The letters A to H match tgxchannellabel by index, so both arrays must keep the same
        /// order and their length of eight.
        /// </summary>
        public string[] tgxchannelshortlabel =
        {
            "A","B","C","D", "E","F","G","H"
        };
        /// <summary>
        /// Numbered names for the same eight channels, as an alternative to the lettered tgx sets.
        /// </summary>
        public string[] ipxchannellabel =
        {
		    "CHANNEL 1", "CHANNEL 2","CHANNEL 3","CHANNEL 4","CHANNEL 5","CHANNEL 6",
		    "CHANNEL 7","CHANNEL 8"
	    };

        /// <summary>
        /// Twenty names laid out as 8 analog, 4 AES and 8 network, matching NROFANALOGINP +
        /// NROFAESINP + NROFOMNEOINP = 8 + 4 + 8 = 20 = NROFINPSRCS; index 12 is therefore NET1,
        /// the first network source.
        /// </summary>
        public string[] inputlabel =
        {
            "ANL1","ANL2","ANL3","ANL4","ANL5","ANL6","ANL7","ANL8",
            "AES1","AES2","AES3","AES4","NET1","NET2","NET3","NET4",
            "NET5","NET6","NET7","NET8"
        };

        /// <summary>
        /// The preset strings start as "-" rather than empty.
        /// </summary>
        public string loadedpreset = "-", presettitle = "-", objectname = "DSPControllerUI";
        public StringBuilder sb = new StringBuilder("");

        // dsp instances

        private double samplerate = 48000;


        /// <summary>
        /// Eight per-channel speaker strings, each starting as ",1"; they run parallel to model and
        /// nrofspk, which the constructor sets to "No Speaker" and 0.
        /// </summary>
        public string[] speaker = { ",1", ",1", ",1", ",1", ",1", ",1", ",1", ",1", };
        public string[] model = new string[8];
        public int[] nrofspk = new int[8];
        /// <summary>
        /// Per-channel distances: GrilleToMicrophone and Grille start at 1 on all eight channels,
        /// AcousticCenterToGrille at 0 from the array default.
        /// </summary>
        public double[] GrilleToMicrophone = {1,1,1,1,1,1,1,1};
        public double[] AcousticCenterToGrille = new double[8];
        public double[] Grille = {1,1,1,1,1,1,1,1};

        public BRAND brand;

        /// <summary>
        /// Sized by PRMSIZE (64) rather than the channel count; each entry starts with gain 0, a
        /// null name and brand 0, which is NEUTRAL's value.
        /// </summary>
        public AMPINFO[] ampinfo = new AMPINFO[DEVICE.PRMSIZE];
        ///////////////////////////////////////////////////////////////////////////////
        // DSP
        public DSP.EQ[,] mastereqarray = {{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
        { new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
        new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()}};
        /// <summary>
        /// Eight rows of two, one row per channel, matching NROFASYMMETRICEQ; like the 8 × 10
        /// master grid above, its shape comes from the literal initializer, so changing a NROF
        /// constant does not resize it.
        /// </summary>
        public DSP.AsymmetricEQ[,] asymmetriceqarray = {{new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()},
        {new DSP.AsymmetricEQ(),new DSP.AsymmetricEQ()}};
        /// <summary>
        /// An 8 × 31 grid: one row per channel and NROFGRAPHICSEQ (31) band filters per row, each a
        /// distinct EQ object, so editing one band never affects another.
        /// </summary>
        public DSP.EQ[,] graphicseqarray = {{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ()}};
        /// <summary>
        /// One MGRAPHICSEQ per channel, each built with argument 0; these are kept beside
        /// graphicseqarray, not inside it.
        /// </summary>
        public DSP.MGRAPHICSEQ[] graphiceq = { new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0),
				new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0), new DSP.MGRAPHICSEQ(0) };
        /// <summary>
        /// masterdelay, linearraydelay, routing, outputdelay, dynamicsarray and firparameter are
        /// plain eight-entry arrays whose elements are not created with new; the constructor writes
        /// into firparameter elements in place, which only works because MFIRPARAMETER is a value
        /// type.
        /// </summary>
        public DSP.MDELAY[] masterdelay = new DSP.MDELAY[8];

        /// <summary>
        /// 8 × 10, one row of NROFCHANNELEQ filters per channel.
        /// </summary>
        public DSP.EQ[,] channeleqarray = {{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),
				new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()}};
        /// <summary>
        /// 8 × 5, one row of NROFLINEARRAYEQ filters per channel.
        /// </summary>
        public DSP.EQ[,] linearrayeqarray = {{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()},
				{ new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ(),new DSP.EQ()}};
        public DSP.MDELAY[] linearraydelay = new DSP.MDELAY[8];
        public DSP.MROUTING[] routing = new DSP.MROUTING[8];
        public DSP.MDELAY[] outputdelay = new DSP.MDELAY[8];

        /// <summary>
        /// Eight crossover objects, one per channel, created eagerly, unlike the delay arrays.
        /// </summary>
        public DSP.XOVER[] xoverarray = {new DSP.XOVER(),new DSP.XOVER(),new DSP.XOVER(),new DSP.XOVER(),new DSP.XOVER(),
			    new DSP.XOVER(),new DSP.XOVER(),new DSP.XOVER()};
        public int xoverlinkAB;

        public DSP.MDYNAMICS[] dynamicsarray = new DSP.MDYNAMICS[8];

        public DSP.MFIRPARAMETER[] firparameter = new DSP.MFIRPARAMETER[8];
        /// <summary>
        /// Per-channel bypass flags indexed like firparameter; firID further down is a separate
        /// eight-entry array.
        /// </summary>
        public int[] firbypass = new int[8];

        /// <summary>
        /// description and amplifier start as empty strings rather than null on all eight channels;
        /// mute, level, polarity, trim and the amplifier ID and gain arrays start at zero, except
        /// amplifiergain, which the constructor sets to 35.
        /// </summary>
        public string[] description = { "", "", "", "", "", "", "", "" };
        public int[] mute = new int[8];
        public float[] level = new float[8];
        public int[] arraypolarity = new int[8];
        public float[] arraytrim = new float[8];
        public string[] amplifier = { "", "", "", "", "", "", "", "" };
        public int[] amplifierid = new int[8];
        public float[] amplifiergain = new float[8];
        public int[] amplifiergainID = new int[8];

        /// <summary>
        /// Eight separate one-byte arrays, one per channel, so each can be written without touching
        /// the others.
        /// </summary>
        public byte[][] configled = { new byte[1], new byte[1], new byte[1], new byte[1], new byte[1], new byte[1], new byte[1], new byte[1] };

        public int dcmsid;
        public int dcmsidID;
        public int dcmsmask;
        public int dcmsmaskID;
        public int dcmsmode;
        public int dcmsmodeID;
        public int editid;

        public float delaytemp;
        public int delaytempID;

        // GUI update
        public int[] firID = new int[8];

        public const int NR_OF_GPIS = 2;
        public const int NROFANALOGINP = 8;
        public const int NROFAESINP = 4;
        public const int NROFOMNEOINP = 8;
        public const int NR_OF_STFLGS_AMP_DEV = 56;
        public const int NR_OF_STFLGS_AMP_SRC = 8;
        public const int NR_OF_STFLGS_AMP_CHN = 31;
        /// <summary>
        /// Length of every sweep's measpts array, 256 points.
        /// </summary>
        public const int NR_OF_GLOBAL_CHECK_ENTRIES = 256;

        /// <summary>
        /// The constructor sizes its source arrays from NROFINPSRCS, but the per-channel arrays use
        /// a literal 8 rather than NROFINPCHAN or NROFOUTCHAN.
        /// </summary>
        public const int NROFINPSRCS = 20;
        public const int NROFINPCHAN = 8;
        public const int NROFOUTCHAN = 8;

        public const int NROFMASTEREQ = 10;
        public const int NROFASYMMETRICEQ = 2;
        public const int NROFCHANNELEQ = 10;
        public const int NROFLINEARRAYEQ = 5;
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;

        public const int NROFAES = 4;

        public const int NROFUSERPRESET = 20;
        public const int NROFFACTPRESET = 1;
        public const int PRESETSIZE = (73220);
        /// <summary>
        /// Length of ampinfo.
        /// </summary>
        public const int PRMSIZE = 64;

        /// <summary>
        /// A single ASCII encoder shared by every instance through this static field.
        /// </summary>
        public static System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();

        /// <summary>
        /// Reads one T from Source starting at byte idx: the size comes from Marshal.SizeOf(T), the
        /// bytes go into a freshly allocated unmanaged block, and PtrToStructure builds the managed
        /// value from there. Marshal.Copy throws if Source holds fewer than idx + size bytes, and
        /// the finally block frees the block on that path as well as on success.
        /// </summary>
        public static T CopyFromByteArray<T>(byte[] Source, int idx = 0)
        {
            int size = Marshal.SizeOf(typeof(T));
            IntPtr p = Marshal.AllocHGlobal(size);
            try
            {
                Marshal.Copy(Source, idx, p, size);
                return (T)(Marshal.PtrToStructure(p, typeof(T)));
            }
            finally
            {
                Marshal.FreeHGlobal(p);
            }
        }

        /// <summary>
        /// Writes the marshaled form of Source into Dest at byte idx; the size is taken from the
        /// object passed in, so a boxed struct works, and Dest must have room for idx + size bytes
        /// or Marshal.Copy throws. The unmanaged block is freed in the finally block either way.
        /// </summary>
        public static void CopyToByteArray<T>(Object Source, byte[] Dest, int idx = 0)
        {
            int size = Marshal.SizeOf(Source);
            IntPtr p = Marshal.AllocHGlobal(size);
            try
            {
                // Passes false because the block is freshly allocated and holds no earlier
                // structure whose contents would need releasing.
                Marshal.StructureToPtr(Source, p, false);
                Marshal.Copy(p, Dest, idx, size);
            }
            finally
            {
                Marshal.FreeHGlobal(p);
            }
        }

        /// <summary>
        /// Builds the nested arrays inside the struct-typed fields; several loops write through
        /// array elements in place, which relies on those element types being value types.
        /// </summary>
        public DEVICE()
        {
            ui = new UI();
            load = new MLOADDLGDATA();
            mr = new MREQUEST();
            // Starts at 4 even though every per-channel array is sized 8.
            nrofchannels = 4;

            inputsource_data = new MINPUTSOURCE_DATA();
            inputsource_data_vu = new MINPUTSOURCE_DATA_VU();

            selection = new MSELECTION[8];

            supervision = new MSUPERVISIONDLGDATA();

            
            devicestatus = new MDANTE_DEVICE_STATUS();
            referencesweep = new MREFERENCESWEEP[8];
            measuredsweep = new MMEASUREDSWEEP[8];

            dantesubscription = new DANTESUBSCRIPTION[8];

            devicesetting.name = "";
            // Elements are written in place, so DANTESUBSCRIPTION must be a value type; each label
            // starts as an empty string instead of null.
            for (int i = 0; i < 8; i++)
                dantesubscription[i].label = "";

            // Eight channel settings; the loops below give each a name and a fresh load range.
            devicesetting.oc = new MCHANNELSETTING[8];

            supervision.devicedetect = new byte[3];

            inputsource_data.ds = 0;
            devicesetting.amp_gain = new float[8];
            devicesetting.input.source_check = new byte[3];
            // Trim and label arrays get NROFINPSRCS (20) slots, one per entry of inputlabel.
            devicesetting.input.source_trim = new float[NROFINPSRCS];
            devicesetting.input.source_label = new MSOURCELABEL[NROFINPSRCS];

            for (int i = 0; i < NROFINPSRCS; i++)
                devicesetting.input.source_label[i].str = "";

            // inputsource_data receives its own trim and label arrays, separate from those in
            // devicesetting, so writing one set leaves the other unchanged.
            inputsource_data.source_trim = new float[NROFINPSRCS];
            inputsource_data.source_label = new MSOURCELABEL[NROFINPSRCS];

            for (int i = 0; i < NROFINPSRCS; i++)
                inputsource_data.source_label[i].str = "";

            inputsource_data.failoverstate = new byte[1];
            inputsource_data.selection = new MSELECTION[8];

            inputsource_data.failovertime = new float[8];
            inputsource_data.fallbacktime = new float[8];
            inputsource_data.failovermode = new byte[8];

            inputsource_data_vu.vu = new float[NROFINPSRCS];

            // Pilot frequency and threshold use a literal 20, the same count as NROFINPSRCS.
            inputsource_data.pilotfreq = new float[20];
            inputsource_data.pilotthresh = new float[20];
            inputsource_data.pilotcheck = new byte[3];
            inputsource_data.pilotdetect = new byte[3];

            inputsource_data.interfacecheck = new byte[3];
            inputsource_data.interfacefail = new byte[3];

            inputsource_data.aeslocked = new byte[1];
            // Four entries, the same count as NROFAES.
            inputsource_data.samplerate = new float[4];

            supervision.logging = new byte[3];

            supervision.inputdetect = new INPUTSTATEFLAGS[8];
            supervision.outputdetect = new OUTPUTSTATEFLAGS[8];

            

            supermeter_reading.device.stateflag = new byte[3];
            supermeter_reading.device.gpi = new byte[1];
            supermeter_reading.device.gpo = new byte[1];
            supermeter_reading.device.amp_led.brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log = new byte[2];

            // 64 * 64 = 4096 bytes of unmanaged memory, which the garbage collector does not
            // track.
            mr.lParam = Marshal.AllocHGlobal(64 * 64);

            for (int j = 0; j < 8; j++)
            {
                measuredsweep[j].sweepresult = new MSWEEPMEASURERESULT();
                // Measured sweeps get all 256 points, each one filled by the loop below.
                measuredsweep[j].sweepresult.measpts = new MUI[NR_OF_GLOBAL_CHECK_ENTRIES];

                referencesweep[j].sweepresult = new MSWEEPMEASURERESULT();
                referencesweep[j].sweepresult.measpts = new MUI[NR_OF_GLOBAL_CHECK_ENTRIES];

                for (int i = 0; i < NR_OF_GLOBAL_CHECK_ENTRIES; i++)
                {
                    measuredsweep[j].sweepresult.measpts[i] = new MUI();
                }

                // Reference sweeps share the 256-slot length, but only indices 0 to 149 are filled
                // here; slots 150 to 255 keep the array default.
                for (int i = 0; i < 150; i++)
                {
                    referencesweep[j].sweepresult.measpts[i] = new MUI();
                }

                devicesetting.oc[j].name = "";

                supervision.inputdetect[j].flags = new byte[1];

                // Reassigned on each of the eight passes, so only the last array survives; its
                // stateflags are therefore set in the second loop, after this one ends, since
                // setting them here would lose them on the next pass.
                supermeter_reading.output = new MOUTPUT[8];
            }


            for (int j = 0; j < 8; j++)
            {

                supermeter_reading.output[j].stateflags = new byte[3];

                // Daten loeschen
                devicesetting.oc[j].name = "";
                devicesetting.oc[j].loadrange = new MLOADRANGE();

                supervision.outputdetect[j].flags = new byte[3];

                firparameter[j].header.header = new char[41];

                // Per-channel defaults: after this loop, model holds "No Speaker", nrofspk 0 and
                // amplifiergain 35 on every one of the eight channels.
                model[j] = "No Speaker";
                nrofspk[j] = 0;

                amplifiergain[j] = 35;
            }  // ENDE for (int j = 0; j < 8; j++)


            // Placeholder "-" strings and fixed-size buffers: four bytes for ip, six for mac, and
            // eight each for ampdrive and ampmode.
            configuration.ds = 0;
            configuration.devicetype = "-";
            configuration.revision = "-";
            configuration.ip = new byte[4];
            configuration.mac = new byte[6];
            configuration.ampdrive = new byte[8];
            configuration.ampmode = new byte[8];
            configuration.breaker = "";

            // Two interface status entries.
            devicestatus.interfacedata = new MDANTE_INTERFACE_STATUS[2];

        }   // ENDE public DEVICE()

    }  // ENDE class DEVICE
}
