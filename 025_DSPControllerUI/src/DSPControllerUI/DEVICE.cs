/*
 * Holds the in-memory model of a device with two inputs and two outputs, covering EQ, delay,
 * crossover, dynamics, FIR, routing, metering, supervision and GPI/GPO job state. Most of this is
 * exposed as public fields. The constructor allocates the nested arrays and per-channel buffers at
 * fixed sizes, so the fields can be indexed right after construction. CopyFromByteArray and
 * CopyToByteArray convert between byte buffers and marshalled structures, such as DSP.MGRAPHICSEQ,
 * through a temporary unmanaged block.
 */
using System;
using System.Runtime.InteropServices;
using static DSPControllerUI.BIT;
using static DSP.FA;

namespace DSPControllerUI
{
    public class DEVICE
	{
        public enum BRAND : int {NEUTRAL=0, GALLADEX=1, EV=2};
        

        #region module constants
        /// <summary>
        /// One ASCIIEncoding shared by all instances; it writes one byte per char and replaces
        /// characters above 0x7F with '?'.
        /// </summary>
        public static System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();


        /// <summary>
        /// Entry type of ampinfo; brand is stored as int rather than BRAND.
        /// </summary>
        public struct AMPINFO
            {
            public float gain;
            public string name;
            public int brand;
            }

        #endregion

        #region variables
        /// <summary>
        /// GPI/GPO tables are sized from this: NR_OF_GPIS·2 = 4 configs and NR_OF_GPIS+3 = 5 jobs
        /// per direction.
        /// </summary>
        public const int NR_OF_GPIS = 2;

        public const int NROFINPCHAN = 2;
        public const int NROFOUTCHAN = 2;
        /// <summary>
        /// These counts give the second dimension of the EQ arrays built in the constructor;
        /// NROFGRAPHICSEQ equals the 31-entry freqs table and MGRAPHICSEQ's SizeConst.
        /// </summary>
        public const int NROFMASTEREQ = 10;
        public const int NROFCHANNELEQ = 6;      
        public const int NROFLINEARRAYEQ = 5;
        public const int NROFGRAPHICSEQ = 31;
        public const int NROFXOVEREQ = 2;
        public const int NROFUSERPRESET = 30;
        public const int NROFFACTPRESET = 2;
        /// <summary>
        /// Byte length of every GPI/GPO config and RX/TX job prm buffer.
        /// </summary>
        public const int PRMSIZE = 64;

        private double samplerate = 48000;
        public RCM28RemoteAmpsUINET.Main mainwindow;

        public long hdev;
        public UI ui;

        /// <summary>
        /// mr.lParam receives a 4096-byte unmanaged block in the constructor.
        /// </summary>
        public MREQUEST mr;                           
        public int breakin;

        public DEVICESETTING devicesetting;
        public MCONFIGURATIONDLGDATA configuration;
        public MSUPERVISIONDLGDATA supervision;
        public SWEEPPARAMETER sweep;

        public MSUPERMETER_READING supermeter_reading;
        public MDANTE_DEVICE_CLOCK_STATUS clockstatus;
        public MDANTE_DEVICE_STATUS devicestatus;
        public MSWEEPRESULT sweepresult;
        public DANTESUBSCRIPTION[] dantesubscription;

        public int     fingerprint;

        public string loadedpreset = "-", presettitle = "-", objectname = "DSPControllerUI";
        public System.Text.StringBuilder sb = new System.Text.StringBuilder("");


        public String[]  speaker = new String[] {",1", ",1"};



        public String[]  model = new String[2];
        public int[]     nrofspk = new int[2];
        /// <summary>
        /// Per-output distances default to 1.0, except AcousticCenterToGrille, which starts at 0.
        /// </summary>
        public double[] GrilleToMicrophone = new double[] {1.0, 1.0}, AcousticCenterToGrille = new double[2], Grille = new double[] {1.0, 1.0};




        public BRAND brand;
        /// <summary>
        /// 64 AMPINFO entries with default values, so each name starts null.
        /// </summary>
        public AMPINFO[] ampinfo = new AMPINFO[64];

        public DSP.EQ[,]    mastereqarray;
        public DSP.EQ[,]    graphicseqarray;
        public DSP.MGRAPHICSEQ[] graphiceq;
        public DSP.MDELAY[] masterdelay;
        public DSP.EQ[,]    channeleqarray;
        public DSP.EQ[,]    linearrayeqarray;
        public DSP.MDELAY[] linearraydelay;
        public DSP.MROUTING[] routing;
        public DSP.MDELAY[] outputdelay;
        public DSP.XOVER[]  xoverarray;
        public int xoverlinkAB;
        public DSP.MDYNAMICS[] dynamicsarray;
        public DSP.MFIRPARAMETER[] firparameter;
        // Read by the plot and EQ views borrowed from 011.
        public int nrofchannels = NROFOUTCHAN;
        /// <summary>
        /// Allocated inline as 2×2, while the other EQ arrays are filled in the constructor.
        /// </summary>
        public DSP.AsymmetricEQ[,] asymmetriceqarray = new DSP.AsymmetricEQ[,] { { new DSP.AsymmetricEQ(), new DSP.AsymmetricEQ() }, { new DSP.AsymmetricEQ(), new DSP.AsymmetricEQ() } };
        public int[] arraypolarity = new int[NROFOUTCHAN];
        public float[] arraytrim = new float[NROFOUTCHAN];
        public int[]          firbypass;                   

        public String[] description;
        public int[] mute;
        public float[] level;

        public string[]  amplifier;                           
        public int[]        amplifierid;
        public float[]      amplifiergain;                       
        public int[]        amplifiergainID;    
                              
        /// <summary>
        /// Jagged array: one byte per output channel, allocated in the constructor.
        /// </summary>
        public byte[][]     configled;

        public GPICFG[] gpicfg;
        public RXJOB[]  rxjobs; 

        public GPOCFG[] gpocfg;
        public TXJOB[]  txjobs;                           

        public int      dcmsid;
        public int      dcmsidID;
        public int      dcmsmask;
        public int      dcmsmaskID;
        public int      dcmsmode;
        public int      dcmsmodeID;        
                                  
        public int      editid;       
      
        public float    delaytemp;
        public int      delaytempID;

        public int[]       firID;     
        #endregion
       
        #region methods
        /// <summary>
        /// Builds the object graph in order. firID comes first, then the UI and status structs.
        /// Next come the per-channel EQ, delay, routing and crossover arrays, with EQ and XOVER
        /// elements created one by one. Then the GPI/GPO tables are built with their prm buffers.
        /// Last are the metering and sweep buffers per input and output channel.
        /// </summary>
        public DEVICE()
            {
                firID = new int[NROFOUTCHAN];
       
            int   i,j;
            float x;
            float[] freqs;
            double e, xx; 
            int   k,l,m,n,o;

            ui            = new UI();

            supervision   = new MSUPERVISIONDLGDATA();
         
            devicestatus = new MDANTE_DEVICE_STATUS();
         
            sweepresult   = new MSWEEPRESULT();

            dantesubscription = new DANTESUBSCRIPTION[2];

            // Ref locals point at the array slots themselves, so setting label changes the stored
            // elements.
            ref DANTESUBSCRIPTION refdantesubscription0 = ref dantesubscription[0];
            ref DANTESUBSCRIPTION refdantesubscription1 = ref dantesubscription[1];
            refdantesubscription0.label = refdantesubscription1.label = "";

            // Input and output settings arrays; their names are set to "" in the per-channel loops
            // below.
            devicesetting.ic   = new INPUTCHANSETTING[NROFINPCHAN];
            devicesetting.oc   = new OUTPUTCHANSETTING[NROFOUTCHAN];
            devicesetting.name = "";

            // Device-level detect and logging flags are 3 bytes each; per-channel flag arrays are
            // allocated in the loops below.
            supervision.devicedetect = new byte[3];
            supervision.logging      = new byte[3];
            supervision.inputdetect  = new INPUTSTATEFLAGS[NROFINPCHAN];
            supervision.outputdetect = new OUTPUTSTATEFLAGS[NROFOUTCHAN];

            supermeter_reading.device.stateflag = new byte[3];
            supermeter_reading.device.gpi       = new byte[1];
            supermeter_reading.device.gpo       = new byte[1];
            supermeter_reading.device.amp_lcd   = new LCDLINE[2];
            supermeter_reading.device.amp_lcd[0].b = new byte[30];
            supermeter_reading.device.amp_lcd[1].b = new byte[30];
            supermeter_reading.device.amp_led.brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log = new byte[2];

            // 10 master EQ bands per output channel.
            mastereqarray = new DSP.EQ[NROFOUTCHAN, NROFMASTEREQ];

            mastereqarray[0, 0] = new DSP.EQ(); mastereqarray[0,1] = new DSP.EQ(); mastereqarray[0,2] = new DSP.EQ(); mastereqarray[0,3] = new DSP.EQ(); 
            mastereqarray[0, 4] = new DSP.EQ(); mastereqarray[0,5] = new DSP.EQ(); mastereqarray[0,6] = new DSP.EQ(); mastereqarray[0,7] = new DSP.EQ(); 
            mastereqarray[0, 8] = new DSP.EQ(); mastereqarray[0,9] = new DSP.EQ();  	
       
            mastereqarray[1, 0] = new DSP.EQ(); mastereqarray[1,1] = new DSP.EQ(); mastereqarray[1,2] = new DSP.EQ(); mastereqarray[1,3] = new DSP.EQ(); 
            mastereqarray[1, 4] = new DSP.EQ(); mastereqarray[1,5] = new DSP.EQ(); mastereqarray[1,6] = new DSP.EQ(); mastereqarray[1,7] = new DSP.EQ(); 
            mastereqarray[1, 8] = new DSP.EQ(); mastereqarray[1,9] = new DSP.EQ();  

            graphicseqarray = new DSP.EQ[NROFOUTCHAN, NROFGRAPHICSEQ];

            graphicseqarray[0, 0] = new DSP.EQ(); graphicseqarray[0, 1] = new DSP.EQ(); graphicseqarray[0, 2] = new DSP.EQ(); graphicseqarray[0, 3] = new DSP.EQ(); 
            graphicseqarray[0, 4] = new DSP.EQ(); graphicseqarray[0, 5] = new DSP.EQ(); graphicseqarray[0, 6] = new DSP.EQ(); graphicseqarray[0, 7] = new DSP.EQ(); 
            graphicseqarray[0, 8] = new DSP.EQ(); graphicseqarray[0, 9] = new DSP.EQ(); graphicseqarray[0, 10] = new DSP.EQ(); graphicseqarray[0, 11] = new DSP.EQ(); 
            graphicseqarray[0, 12] = new DSP.EQ(); graphicseqarray[0, 13] = new DSP.EQ(); graphicseqarray[0, 14] = new DSP.EQ(); graphicseqarray[0, 15] = new DSP.EQ(); 
            graphicseqarray[0, 16] = new DSP.EQ(); graphicseqarray[0, 17] = new DSP.EQ(); graphicseqarray[0, 18] = new DSP.EQ(); graphicseqarray[0, 19] = new DSP.EQ(); 
            graphicseqarray[0, 20] = new DSP.EQ(); graphicseqarray[0, 21] = new DSP.EQ(); graphicseqarray[0, 22] = new DSP.EQ(); graphicseqarray[0, 23] = new DSP.EQ(); 
            graphicseqarray[0, 24] = new DSP.EQ(); graphicseqarray[0, 25] = new DSP.EQ(); graphicseqarray[0, 26] = new DSP.EQ(); graphicseqarray[0, 27] = new DSP.EQ(); 
            graphicseqarray[0, 28] = new DSP.EQ(); graphicseqarray[0, 29] = new DSP.EQ(); graphicseqarray[0, 30] = new DSP.EQ(); 


            graphicseqarray[1, 0] = new DSP.EQ(); graphicseqarray[1, 1] = new DSP.EQ(); graphicseqarray[1, 2] = new DSP.EQ(); graphicseqarray[1, 3] = new DSP.EQ(); 
            graphicseqarray[1, 4] = new DSP.EQ(); graphicseqarray[1, 5] = new DSP.EQ(); graphicseqarray[1, 6] = new DSP.EQ(); graphicseqarray[1, 7] = new DSP.EQ(); 
            graphicseqarray[1, 8] = new DSP.EQ(); graphicseqarray[1, 9] = new DSP.EQ(); graphicseqarray[1, 10] = new DSP.EQ(); graphicseqarray[1, 11] = new DSP.EQ(); 
            graphicseqarray[1, 12] = new DSP.EQ(); graphicseqarray[1, 13] = new DSP.EQ(); graphicseqarray[1, 14] = new DSP.EQ(); graphicseqarray[1, 15] = new DSP.EQ(); 
            graphicseqarray[1, 16] = new DSP.EQ(); graphicseqarray[1, 17] = new DSP.EQ(); graphicseqarray[1, 18] = new DSP.EQ(); graphicseqarray[1, 19] = new DSP.EQ(); 
            graphicseqarray[1, 20] = new DSP.EQ(); graphicseqarray[1, 21] = new DSP.EQ(); graphicseqarray[1, 22] = new DSP.EQ(); graphicseqarray[1, 23] = new DSP.EQ(); 
            graphicseqarray[1, 24] = new DSP.EQ(); graphicseqarray[1, 25] = new DSP.EQ(); graphicseqarray[1, 26] = new DSP.EQ(); graphicseqarray[1, 27] = new DSP.EQ(); 
            graphicseqarray[1, 28] = new DSP.EQ(); graphicseqarray[1, 29] = new DSP.EQ(); graphicseqarray[1, 30] = new DSP.EQ(); 


            // MGRAPHICSEQ(0) allocates the 31 band values and the bypass and dummy bytes, so the
            // struct marshals at its packed 136-byte size.
            graphiceq  = new DSP.MGRAPHICSEQ[NROFOUTCHAN];
            graphiceq[0] = new DSP.MGRAPHICSEQ(0);
            graphiceq[1] = new DSP.MGRAPHICSEQ(0);

            masterdelay = new DSP.MDELAY[NROFOUTCHAN];

            channeleqarray = new DSP.EQ[NROFOUTCHAN, NROFCHANNELEQ];

            channeleqarray[0, 0] = new DSP.EQ(); channeleqarray[0,1] = new DSP.EQ(); channeleqarray[0,2] = new DSP.EQ(); 
            channeleqarray[0, 3] = new DSP.EQ(); channeleqarray[0,4] = new DSP.EQ(); channeleqarray[0,5] = new DSP.EQ();

            channeleqarray[1, 0] = new DSP.EQ(); channeleqarray[1,1] = new DSP.EQ(); channeleqarray[1,2] = new DSP.EQ(); 
            channeleqarray[1, 3] = new DSP.EQ(); channeleqarray[1,4] = new DSP.EQ(); channeleqarray[1,5] = new DSP.EQ();

            linearrayeqarray = new DSP.EQ[NROFOUTCHAN, NROFLINEARRAYEQ];

            linearrayeqarray[0, 0] = new DSP.EQ(); linearrayeqarray[0,1] = new DSP.EQ(); linearrayeqarray[0,2] = new DSP.EQ(); 
            linearrayeqarray[0, 3] = new DSP.EQ(); linearrayeqarray[0,4] = new DSP.EQ();

            linearrayeqarray[1, 0] = new DSP.EQ(); linearrayeqarray[1,1] = new DSP.EQ(); linearrayeqarray[1,2] = new DSP.EQ(); 
            linearrayeqarray[1, 3] = new DSP.EQ(); linearrayeqarray[1,4] = new DSP.EQ();

            linearraydelay = new DSP.MDELAY[NROFOUTCHAN];
            routing = new DSP.MROUTING[NROFOUTCHAN];

            outputdelay = new DSP.MDELAY[NROFOUTCHAN];
            xoverarray  = new DSP.XOVER [NROFOUTCHAN];
            xoverarray[0] = new DSP.XOVER();
            xoverarray[1] = new DSP.XOVER();
         
            dynamicsarray = new DSP.MDYNAMICS[NROFOUTCHAN];
            firparameter = new DSP.MFIRPARAMETER[NROFOUTCHAN];
            firbypass = new int[NROFOUTCHAN];

            description = new String[NROFOUTCHAN]{"", ""};

            mute = new int[NROFOUTCHAN];
            level = new float[NROFOUTCHAN];

            amplifier = new string[NROFOUTCHAN]{"",""};
            
            amplifierid = new int[NROFOUTCHAN];
            amplifiergain = new float[NROFOUTCHAN];
            amplifiergainID = new int[NROFOUTCHAN];
                               
            configled = new byte[NROFOUTCHAN][];
            configled[0] = new byte[1];
            configled[1] = new byte[1];

            // NR_OF_GPIS·2 = 4 GPI configs; each element is created before the loop below attaches
            // its prm buffer.
            gpicfg = new GPICFG[DEVICE.NR_OF_GPIS*2];
          
            gpicfg[0]       = new GPICFG();
            gpicfg[1]       = new GPICFG();
            gpicfg[2]       = new GPICFG();
            gpicfg[3]       = new GPICFG();
         

            rxjobs = new RXJOB[DEVICE.NR_OF_GPIS+3];

            rxjobs[0]       = new RXJOB();
            rxjobs[1]       = new RXJOB();
            rxjobs[2]       = new RXJOB();
            rxjobs[3]       = new RXJOB();
            rxjobs[4]       = new RXJOB();

            gpocfg = new GPOCFG[DEVICE.NR_OF_GPIS*2];
           
            gpocfg[0]       = new GPOCFG();
            gpocfg[1]       = new GPOCFG();
            gpocfg[2]       = new GPOCFG();
            gpocfg[3]       = new GPOCFG();           



            txjobs = new TXJOB[DEVICE.NR_OF_GPIS+3];

            txjobs[0]       = new TXJOB();
            txjobs[1]       = new TXJOB();
            txjobs[2]       = new TXJOB();
            txjobs[3]       = new TXJOB();
            txjobs[4]       = new TXJOB();
 

            // Each config in both tables gets a PRMSIZE (64) byte buffer; the bound equals the
            // array length of 4.
            for (i=0; i<(DEVICE.NR_OF_GPIS*2);i++)
                {
                gpicfg[i].prm = new byte[PRMSIZE];
                gpocfg[i].prm = new byte[PRMSIZE];
                }

            // Jobs get the same 64-byte buffer; the bound NR_OF_GPIS+3 = 5 equals the length of
            // both job arrays.
            for (i=0; i<(DEVICE.NR_OF_GPIS+3);i++)
               {
                 rxjobs[i].prm = new byte[PRMSIZE];
                 txjobs[i].prm = new byte[PRMSIZE];
               } 
          
            // 31 graphic-EQ band centres from 20 Hz to 20 kHz; a sized initializer must hold
            // exactly NROFGRAPHICSEQ values or the code does not compile.
            freqs = new float[NROFGRAPHICSEQ] {20, 25, 31.5f, 40, 50, 63, 80, 100, 125, 160,  200,  250,  315,  400,
                                               500, 630, 800, 1000, 1250, 1600, 2000, 2500, 3150, 4000, 5000, 6300, 8000, 10000, 12500, 16000, 20000};

            // 4096 bytes of unmanaged memory; AllocHGlobal does not zero it and the garbage
            // collector does not reclaim it.
            mr.lParam = System.Runtime.InteropServices.Marshal.AllocHGlobal(4096);

           
            e = Math.Log(1000);

            // One sweep result per input channel, each with 150 measured and 150 reference points
            // created in the loop below.
            sweepresult.r = new SWEEPRESULTVALUES[DEVICE.NROFINPCHAN];

          
            supermeter_reading.input = new MINPUT[DEVICE.NROFINPCHAN];
     
            // input elements are structs, so the ref locals write sens_audioin_dummy8 (2 bytes)
            // into the array element itself rather than into a copy.
            ref MINPUT refminput0 = ref supermeter_reading.input[0];
            ref byte[] refminput0sens_audioin_dummy8 = ref refminput0.sens_audioin_dummy8;
            refminput0sens_audioin_dummy8 = new byte[2]; ;        
     
            ref MINPUT refminput1 = ref supermeter_reading.input[1];
            ref byte[] refminput1sens_audioin_dummy8 = ref refminput1.sens_audioin_dummy8;
            refminput1sens_audioin_dummy8 = new byte[2];        

            // For each input: one stateflags byte, both sweep point buffers, an empty name and a
            // one-byte detect flag array.
            for (i=0;i<DEVICE.NROFINPCHAN;i++)
                {
                supermeter_reading.input[i].stateflags = new byte[1];

                sweepresult.r[i].measpts    = new MUI[150];
                sweepresult.r[i].refmeaspts = new MUI[150];

                for (j=0; j<150;j++) 
                    {
                    sweepresult.r[i].measpts[j]    =  new MUI();

                    }

                for (j=0; j<150;j++) 
                    {
                    sweepresult.r[i].refmeaspts[j] =  new MUI();
                    }

                devicesetting.ic[i].name        = "";

                supervision.inputdetect[i].flags =  new byte[1];

                    for (k=0; k<NROFMASTEREQ; k++) 
                        {
                        xx = Math.Exp((k+1) * e / (NROFMASTEREQ+1));
                        }

                    for (l=0; l<NROFGRAPHICSEQ; l++) 
                        {
                        x = freqs[l];
                        }
                } //for (i=0;i<DEVICE.NROFINPCHAN;i++)



            supermeter_reading.output = new MOUTPUT[DEVICE.NROFOUTCHAN];

            // For each output: 3-byte state and clip flag buffers, a new LOADRANGE and a 41-char
            // FIR header. Defaults are "No Speaker", 0 speakers and amplifier gain 35.
            for (m=0;m<DEVICE.NROFOUTCHAN;m++)
                {
                supermeter_reading.output[m].stateflags = new byte[3];
                supermeter_reading.output[m].clipflags  = new byte[3];

                devicesetting.oc[m].name      = "";
                devicesetting.oc[m].loadrange = new LOADRANGE();

                supervision.outputdetect[m].flags = new byte[3];

                for (n=0; n<5;n++) 
                    {
                    xx = Math.Exp((n+1) * e / 6);
            
                    }

                for (o=0; o<6;o++) 
                    {
                    xx = Math.Exp((o+1) * e / 7);
                    }

                firparameter[m].header.header = new char[41];
            
                model[m] = "No Speaker";
                nrofspk[m] = 0;
                amplifiergain[m] = 35.0f;
                }

            configuration.devicetype = configuration.revision = "-";
  
            // All three ref locals alias the configuration field, so ip (4 bytes), mac (6 bytes)
            // and gpi (1 byte) land on the stored value, just as assigning configuration.ip and
            // the others directly would.
            ref MCONFIGURATIONDLGDATA refconfiguration0 = ref configuration;
            ref byte[] refconfiguration0ip = ref refconfiguration0.ip;
            refconfiguration0ip = new byte[4];
  
            ref MCONFIGURATIONDLGDATA refconfiguration1 = ref configuration;
            ref byte[] refconfiguration1mac = ref refconfiguration1.mac;
            refconfiguration1mac = new byte[6];
                
            ref MCONFIGURATIONDLGDATA refconfiguration = ref configuration;
            ref byte[] refconfigurationgpi = ref refconfiguration.gpi;
            refconfigurationgpi = new byte[1];

            // Two interface status entries.
            devicestatus.interfacedata  =  new MDANTE_INTERFACE_STATUS[2];
           
            } // DEVICE()





        /// <summary>
        /// Copies Marshal.SizeOf(T) bytes from Source, starting at idx, into a temporary unmanaged
        /// block. It then builds T from that block and frees it. Source needs at least idx + size
        /// bytes, e.g. an MGRAPHICSEQ at idx 10 needs 146; with fewer, Marshal.Copy throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public static T CopyFromByteArray<T>( byte[] Source, int idx=0)
            {
            int   sizeType = Marshal.SizeOf(typeof(T));
            IntPtr src       = Marshal.AllocHGlobal(sizeType);
            Marshal.Copy(Source, idx, src, sizeType);
        
            T  returnVal  = (T)Marshal.PtrToStructure(src, typeof(T));
            Marshal.FreeHGlobal(src);
        
            return returnVal;
            }

        /// <summary>
        /// Writes Source's marshalled bytes into Dest at idx. StructureToPtr with fDeleteOld = false
        /// leaves the unset contents of the fresh block alone before the copy.
        /// </summary>
        public static void CopyToByteArray<T>(Object Source, byte[] Dest, int idx=0)
            {
       
            // The size comes from the runtime type of Source, not from T. ByValArray fields whose
            // length differs from their SizeConst make StructureToPtr throw.
            int sizeType = Marshal.SizeOf(Source);
            IntPtr src = Marshal.AllocHGlobal(sizeType);
            Marshal.StructureToPtr(Source, src, false);

            // Dest needs idx + size bytes, e.g. 136 for an MGRAPHICSEQ at idx 0.
            Marshal.Copy(src, Dest, idx, sizeType);
            Marshal.FreeHGlobal(src);
            return;
            }

       #endregion





        }
}
