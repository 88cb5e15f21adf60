/*
 * Turns the raw parameter blobs of GPI and GPO slots into short display strings, and converts
 * debounce times between device counts and milliseconds. GetGpiParameter and GetGpoParameter
 * choose a struct type from the FUNCTION or CONDITION value, copy it from the start of the byte
 * array with DEVICE.CopyFromByteArray, and format its fields. For their Absolute, Relative and
 * Toggle cases both use MakeStringFromGPIOPRM_PRM. The static name tables are indexed directly by
 * parameter indices or bit positions, so their order has to match the device's numbering. Nothing
 * here changes state after the tables are initialised.
 */
using System;

namespace DSPControllerUI
{
   public class CFG
   {
      /// <summary>
      /// Builds "ChA.", "ChB." or "ChA-B." from bits 0x80 and 0x40 of the first channelmask byte,
      /// then adds the command name chosen by type and idx. Types 1 and 2 append from the input or
      /// output DSP table. Type 0 replaces the whole string with the device command, so no channel
      /// prefix remains. Any other type leaves just the prefix. Example: mask 0xC0, type 2, idx 7
      /// gives "ChA-B.route". idx must lie inside the chosen table or the indexing throws.
      /// </summary>
      public static string MakeStringFromGPIOPRM_PRM(ref GPIOPRM_PRM prm)
      {
         string s = "";
         if ((prm.channelmask[0] & 0x80) != 0)
            s = "ChA";
         if ((prm.channelmask[0] & 0x40) != 0)
         {
            if (s.Length != 0)
               s += "-B";
            else
               s = "ChB";
         }
         // With neither channel bit set the text still ends in a full stop, so a command name
         // follows "(no channel selected).".
         if (s.Length == 0)
            s = "(no channel selected).";
         else
            s += ".";

         switch (prm.type)
         {
            case 0:
               s = szdevicecmd[prm.idx];
               break;
            case 1:
               s += szinputdspcmd[prm.idx];
               break;
            case 2:
               s += szoutputdspcmd[prm.idx];
               break;
         }
         return s;
      }
      /// <summary>
      /// mode indexes testgenmode directly: 0 is sine, 1 white, 2 pink. Any other value throws
      /// IndexOutOfRangeException.
      /// </summary>
      public static string GetTestGenMode(int mode)
      {
         return testgenmode[mode];
      }
      /// <summary>
      /// Lists the names of set state flags, comma separated: device bits first, then the input
      /// bits of both channels, then the output bits of both channels, with no channel prefix. Only
      /// as many bits are checked as each name table has entries. Returns an empty string when
      /// nothing is set. The StateFlag case of GetGpoParameter differs: it groups by channel, adds
      /// INPA.-style prefixes and returns "-" when empty.
      /// </summary>
      public static string MakeStringFromGPIOPRM_PRM (ref GPOPRM_STATEFLAGS prm)
      {
         string s = "";
         for (int i = 0; i < szflags.Length; i++)
         {
            if (BIT.getonebit(ref prm.device, i) == true)
            {
               if (s.Length != 0)
                  s += ",";
               s += szflags[i];
            }
         }
         // channel is read at index 0 and 1, so it must hold at least two entries.
         for (int c = 0; c < 2; c++)
         {
            for (int i = 0; i < szinputflags.Length; i++)
            {
               if (BIT.getonebit(ref prm.channel[c].ic, i) == true)
               {
                  if (s.Length != 0)
                     s += ",";
                  s += szinputflags[i];
               }
            }
         }
         for (int c = 0; c < 2; c++)
         {
            for (int i = 0; i < szoutputflags.Length; i++)
            {
               if (BIT.getonebit(ref prm.channel[c].oc, i) == true)
               {
                  if (s.Length != 0)
                     s += ",";
                  s += szoutputflags[i];
               }
            }
         }
         return s;
      }

      /// <summary>
      /// function and condition hold the display names of FUNCTION and CONDITION in the same order,
      /// so an enum value cast to int indexes its name. Both have nine entries and must be edited
      /// together with the enums.
      /// </summary>
      public static string[] function = new string[]{"Empty", "Power", "Absolute",   "Relative", "Toggle",   "Preset",   "Memoflag",     "Measurement", "Testgenerator" };
      public static string[] condition = new string[] {"Empty", "Power", "Absolute",   "Temp", "VU",   "GPI",    "StateFlag",     "MemoFlag", "Preset" };
      public enum FUNCTION {Empty, Power, Absolute, Relative, Toggle, Preset, Memoflag, Measurement, Testgenerator, };
      public enum CONDITION {Empty, Power, Absolute,   Temp, VU,  GPI,    StateFlag,     Memoflag, Preset };

      /// <summary>
      /// Command name tables for MakeStringFromGPIOPRM_PRM, each indexed by the parameter's idx:
      /// szdevicecmd for type 0, szinputdspcmd for type 1, szoutputdspcmd for type 2. Entries shown
      /// as "-" have no name.
      /// </summary>
      public static string[] szdevicecmd =  { "-",  "-", "-", "-", "-", "AudioInput"};
      public static string[] szinputdspcmd =  { "-", "-", "pilotthreshold", "pilotnotch", "Master.Eq1.Bypass", "Master.Eq1.Type", "Master.Eq1.Freq", "Master.Eq1.Slope", "Master.Eq1.Gain", "Master.Eq1.Quality", "Master.Eq2.Bypass", "Master.Eq2.Type", "Master.Eq2.Freq", "Master.Eq2.Slope", "Master.Eq2.Gain", "Master.Eq2.Quality", "Master.Eq3.Bypass", "Master.Eq3.Type", "Master.Eq3.Freq", "Master.Eq3.Slope", "Master.Eq3.Gain", "Master.Eq3.Quality", "Master.Eq4.Bypass", "Master.Eq4.Type", "Master.Eq4.Freq", "Master.Eq4.Slope", "Master.Eq4.Gain", "Master.Eq4.Quality", "Master.Eq5.Bypass", "Master.Eq5.Type", "Master.Eq5.Freq", "Master.Eq5.Slope", "Master.Eq5.Gain", "Master.Eq5.Quality", "Master.Eq6.Bypass", "Master.Eq6.Type", "Master.Eq6.Freq", "Master.Eq6.Slope", "Master.Eq6.Gain", "Master.Eq6.Quality", "Master.Eq7.Bypass", "Master.Eq7.Type", "Master.Eq7.Freq", "Master.Eq7.Slope", "Master.Eq7.Gain", "Master.Eq7.Quality", "Master.Eq8.Bypass", "Master.Eq8.Type", "Master.Eq8.Freq", "Master.Eq8.Slope", "Master.Eq8.Gain", "Master.Eq8.Quality", "Master.Eq9.Bypass", "Master.Eq9.Type", "Master.Eq9.Freq", "Master.Eq9.Slope", "Master.Eq9.Gain", "Master.Eq9.Quality", "Master.Eq10.Bypass", "Master.Eq10.Type", "Master.Eq10.Freq", "Master.Eq10.Slope", "Master.Eq10.Gain", "Master.Eq10.Quality", "Master.Delay.Bypass", "Master.Delay.Value", "Input.Mute", "Input.Name", "Input.Gain", "-", "-" };
      public static string[] szoutputdspcmd = { "-",  "-", "pilotthreshold", "pilotgenenable", "pilotgenlevel", "testgenenable", "etstgenlevel", "route", "Array.Delay.Bypass", "Array.Delay.Value", "XOver.Delay.Bypass", "XOver.Delay.Value", "Output.Delay.Bypass", "Output.Delay.Value", "Array.Eq1.Bypass", "Array.Eq1.Type", "Array.Eq1.Slope", "Array.Eq1.Freq", "Array.Eq1.Gain", "Array.Eq1.Quality", "Array.Eq2.Bypass", "Array.Eq2.Type", "Array.Eq2.Slope", "Array.Eq2.Freq", "Array.Eq2.Gain", "Array.Eq2.Quality", "Array.Eq3.Bypass", "Array.Eq3.Type", "Array.Eq3.Slope", "Array.Eq3.Freq", "Array.Eq3.Gain", "Array.Eq3.Quality", "Array.Eq4.Bypass", "Array.Eq4.Type", "Array.Eq4.Slope", "Array.Eq4.Freq", "Array.Eq4.Gain", "Array.Eq4.Quality", "Array.Eq5.Bypass", "Array.Eq5.Type", "Array.Eq5.Slope", "Array.Eq5.Freq", "Array.Eq5.Gain", "Array.Eq5.Quality", "Speaker.Eq1.Bypass", "Speaker.Eq1.Type", "Speaker.Eq1.Slope", "Speaker.Eq1.Freq", "Speaker.Eq1.Gain", "Speaker.Eq1.Quality", "Speaker.Eq2.Bypass", "Speaker.Eq2.Type", "Speaker.Eq2.Slope", "Speaker.Eq2.Freq", "Speaker.Eq2.Gain", "Speaker.Eq2.Quality", "Speaker.Eq3.Bypass", "Speaker.Eq3.Type", "Speaker.Eq3.Slope", "Speaker.Eq3.Freq", "Speaker.Eq3.Gain", "Speaker.Eq3.Quality", "Speaker.Eq4.Bypass", "Speaker.Eq4.Type", "Speaker.Eq4.Slope", "Speaker.Eq4.Freq", "Speaker.Eq4.Gain", "Speaker.Eq4.Quality", "Speaker.Eq5.Bypass", "Speaker.Eq5.Type", "Speaker.Eq5.Slope", "Speaker.Eq5.Freq", "Speaker.Eq5.Gain", "Speaker.Eq5.Quality", "Speaker.Eq6.Bypass", "Speaker.Eq6.Type", "Speaker.Eq6.Slope", "Speaker.Eq6.Freq", "Speaker.Eq6.Gain", "Speaker.Eq6.Quality", "XOver.Hipass.Response", "XOver.Hipass.Freq", "XOver.Lopass.Response", "XOver.Lopass.Freq", "Fir.Bypass", "Fir", "Polarity", "Mute", "Level", "Trim", "Limiter.Bypass", "Limiter.Type", "Limiter.Threshold", "Limiter.Attacktime", "Limiter.Releasetime", "Config", "Description", "SpeakerProtection.Bypass", "SpeakerProtection" };
      public static string[] testgenmode = { "sine", "white", "pink" };

      /// <summary>
      /// Flag name tables indexed by bit position: szflags for the device word (24 names),
      /// szoutputflags for each channel's oc bits (18), szinputflags for each channel's ic bits
      /// (1). A table's length sets how many bits the formatters inspect, so bits beyond it are
      /// never shown.
      /// </summary>
      static string[] szflags = {"POWER", "STANDBY", "POLL", "NONVLT", "COLLECT", "GLOBAL", "OVT", "DIRTY", "PRSGATE", "BRIDGED", "PARALLEL", "GNDLIFT", "LEVELCTRL", "VOLTDOUB", "THERMSD", "CBPWARN", "AESLOCK", "ERRDISP", "AESERROR", "VLT_WARN", "OP_PW", "OP_ID", "AES_OK","AESINPUT" };
      static string[] szoutputflags = {"PSOVL", "HFDET", "SHORTED", "THERMPROT", "PROTECT", "AMPFAIL", "MUTE", "GNDFLT", "GAINRED", "DISHI", "DISMID", "Z_VALID", "Z_MIN", "Z_MAX", "PILOTFAIL", "MEAS", "THRM_HDRM", "ANL_LIM" };
      static string[] szinputflags ={"PILOTFAIL"};

      /// <summary>
      /// Converts a debounce count to milliseconds at 16.384 ms per count, rounded to whole
      /// milliseconds in the invariant culture. For example, 61 counts give 999.424, shown as "999
      /// ms".
      /// </summary>
      public static string DebounceTime(int v)
      {
         return (v * 16.384).ToString("F00", System.Globalization.CultureInfo.InvariantCulture) + " ms";
      }
      /// <summary>
      /// Parses milliseconds back into counts, rounding to the nearest count, and writes ival only
      /// when parsing succeeds. The text must be a bare number: the " ms" suffix from the other
      /// overload makes TryParse fail. Parsing uses the current culture, not the invariant one.
      /// Example: "1000" gives 1000 / 16.384 + 0.5 = 61.5, truncated to 61.
      /// </summary>
      public static bool DebounceTime(string s, ref int ival)
      {
         double d = 0;

         if (double.TryParse(s, out d) == true)
         {

            // The 0x3ff mask keeps the low 10 bits, so results wrap rather than saturate: 1024
            // counts become 0.
            ival = ((int)(d / 16.384 + .5)) & 0x3ff;
            if (ival < 0) ival = 0;
            return true;
         }
         return false;
      }        
        
      /// <summary>
      /// Picks the struct for function f, copies it from the start of prm and returns its text.
      /// Power and Preset return early. Absolute, Relative and Toggle share the GPIOPRM_PRM
      /// formatter. Empty and any unknown value fall to default and give a run of spaces.
      /// </summary>
      public static string GetGpiParameter(FUNCTION f, ref byte[] prm)
      {
          string result = "";
          switch (f)
          {
              default:
                  result = "                              ";
                  break;
              case FUNCTION.Power:
                  GPIPRM_POWER powerprm = DEVICE.CopyFromByteArray<GPIPRM_POWER>(prm, 0);
                  // swtch 0 is off, 1 is on, and any other value is flip.
                  if (powerprm.swtch == 0)
                  {
                      result = "off";
                  }
                  else if (powerprm.swtch == 1)
                  {
                      result = "on";
                  }
                  else
                      return result = "flip";
                  
                 break;
              case FUNCTION.Absolute:
              case FUNCTION.Relative:
              case FUNCTION.Toggle:
                  GPIOPRM_PRM p = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(prm, 0);
                  result = MakeStringFromGPIOPRM_PRM(ref p);
                  break;
              case  FUNCTION.Preset:
                  GPIPRM_PRESET presetprm = DEVICE.CopyFromByteArray<GPIPRM_PRESET>(prm, 0);
                  // Indices 0 to 29 are user presets numbered from 1, and higher ones are factory
                  // presets numbered from 1 again. Index 0 gives "U01", 29 gives "U30", 30 gives
                  // "F01".
                  if (presetprm.index < 30)
                       return  "U" + ((presetprm.index + 1).ToString("D2"));
                  else
                       return  "F" + ((presetprm.index + 1 - 30).ToString("D2"));
              // Each bit position is sorted into at most one of three groups. It goes to set when
              // both clear and toggle are on, to clear when only clear is on, and to toggle when
              // only toggle is on. Bits with neither stay out of all three. For example, clear
              // 0b011 and toggle 0b101 put bit 0 in set, bit 1 in clr and bit 2 in tgl.
              case FUNCTION.Memoflag:
                   GPIPRM_MEMO memoprm = DEVICE.CopyFromByteArray<GPIPRM_MEMO>(prm, 0);
                   byte[] s = new byte[memoprm.clear.Length];
                   byte[] c = new byte[memoprm.clear.Length];
                   byte[] t = new byte[memoprm.clear.Length];
                   // s, c and t all take the length of memoprm.clear, so memoprm.toggle is read for the same
                   // number of bits.
                   for (int i = 0; i < s.Length * 8; i++)
                   {
                       if ((BIT.getonebit(ref memoprm.clear, i)) && (BIT.getonebit(ref memoprm.toggle, i)))
                           BIT.setonebit(ref s, i, true);
                       else if ((BIT.getonebit(ref memoprm.clear, i)) == true)
                           BIT.setonebit(ref c, i, true);
                       else if ((BIT.getonebit(ref memoprm.toggle, i)) == true)
                           BIT.setonebit(ref t, i, true);
                   }
                   // The code treats "NONE" from BIT.ToString as an empty group and shows it as
                   // "-".
                   result = "set: ";
                   string set = BIT.ToString(ref s, s.Length * 8);
                   if (set == "NONE")
                         result += "-";
                   else
                         result += set;
                   result += " clr: ";
                   set = BIT.ToString(ref c, c.Length * 8);
                   if (set == "NONE")
                       result += "-";
                   else
                       result += set;
                   result += " tgl: ";
                   set = BIT.ToString(ref t, t.Length * 8);
                   if (set == "NONE")
                       result += "-";
                   else
                       result += set;
                   break;

              case FUNCTION.Measurement:
                  {
                      GPIPRM_MEAS measprm = DEVICE.CopyFromByteArray<GPIPRM_MEAS>(prm, 0);

                      // The channel prefix is built as in MakeStringFromGPIOPRM_PRM but ends in a
                      // space instead of a full stop.
                      if ((measprm.channelmask[0] & 0x80) != 0)
                          result = "ChA";
                      if ((measprm.channelmask[0] & 0x40) != 0)
                      {
                          if (result.Length != 0)
                              result += "-B";
                          else
                              result = "ChB";
                      }
                      if (result.Length == 0)
                          result = "(no channel selected) ";
                      else
                          result += " ";

                      // Fields are joined with commas. level uses default formatting; the other
                      // numbers are rounded to no decimals in the invariant culture. Bit
                      // 0x02000000 of the packed field chooses solo over mix, and bit 0x04000000
                      // chooses pre over post.
                      result = result + measprm.meas.level + " dB," + measprm.meas.f_start.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " Hz," + measprm.meas.f_stop.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " Hz," + measprm.meas.q.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + "," + measprm.meas.settletime.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " s," + ((measprm.meas.id16_steps8_linear_solo_pre & 0x02000000) != 0 ? "solo" : "mix") + "," + ((measprm.meas.id16_steps8_linear_solo_pre & 0x04000000) != 0 ? "pre" : "post");
                  }
                  break;
              case FUNCTION.Testgenerator:
                  {
                      GPIPRM_TESTGEN testgenprm = DEVICE.CopyFromByteArray<GPIPRM_TESTGEN>(prm, 0);

                      if ((testgenprm.channelmask[0] & 0x80) != 0)
                          result = "ChA";
                      if ((testgenprm.channelmask[0] & 0x40) != 0)
                      {
                          if (result.Length != 0)
                              result += "-B";
                          else
                              result = "ChB";
                      }
                      if (result.Length == 0)
                          result = "(no channel selected) ";
                      else
                          result += " ";

                      // mode goes through GetTestGenMode, so a mode outside 0 to 2 throws. solo,
                      // pre and on count as set for any nonzero value.
                      result = result + testgenprm.frequency.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " Hz," + GetTestGenMode(testgenprm.mode) + "," + ((testgenprm.solo != 0) ? "solo" : "mix") + "," + ((testgenprm.pre != 0) ? "pre" : "post") + "," + ((testgenprm.on != 0) ? "on" : "off") + "," + testgenprm.level.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " dB";
                  }
                  break;
          }
          return result;
      }

      /// <summary>
      /// GPO counterpart of GetGpiParameter, dispatching on condition f. Power yields an empty
      /// string, and Empty and unknown values yield the run of spaces. Absolute reuses
      /// MakeStringFromGPIOPRM_PRM.
      /// </summary>
      public static string GetGpoParameter(CONDITION f, ref byte[] prm)
      {
          string result = "";
          switch (f)
          {
              default:
                  result = "                              ";
                  break;
              case CONDITION.Power:
                  break;
              case CONDITION.Absolute:
                  GPIOPRM_PRM absoluteprm = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(prm, 0);
                  result = MakeStringFromGPIOPRM_PRM(ref absoluteprm);
                  break;
              case CONDITION.Temp:
                  GPOPRM_TEMP tempprm = DEVICE.CopyFromByteArray<GPOPRM_TEMP>(prm, 0);
                  result = tempprm.celsius.ToString("F0", System.Globalization.CultureInfo.InvariantCulture) + " °C";
                  break;
              case CONDITION.VU:
                  GPOPRM_VU vuprm = DEVICE.CopyFromByteArray<GPOPRM_VU>(prm, 0);
                  // Example: channelmask 0xC0 and selection 0xA0 give "ChA-B.INP,PEAKLIM". comma
                  // records whether a name has been written, so separators go only between names.
                  if ((vuprm.channelmask[0] & 0x80) != 0)
                      result = "ChA";
                  if ((vuprm.channelmask[0] & 0x40) != 0)
                  {
                      if (result.Length != 0)
                          result += "-B";
                      else
                          result = "ChB";
                  }
                  if (result.Length == 0)
                      result = "(no channel selected).";
                  else
                      result += ".";

                  bool comma = false;
                  if ((vuprm.selection & 0x80) != 0)
                  {
                      comma = true;
                      result += "INP";
                  }
                  if ((vuprm.selection & 0x40) != 0)
                  {
                      if (comma)
                          result += ",";
                      else
                          comma = true;
                      result += "OUT";

                  }
                  if ((vuprm.selection & 0x20) != 0)
                  {
                      if (comma)
                          result += ",";
                      else
                          comma = true;
                      result += "PEAKLIM";
                  }
                  if ((vuprm.selection & 0x10) != 0)
                  {
                      if (comma)
                          result += ",";
                      else
                          comma = true;
                      result += "TEMPLIM";
                  }
                  break;
              case CONDITION.GPI:
                  GPOPRM_GPI gpiprm = DEVICE.CopyFromByteArray<GPOPRM_GPI>(prm, 0);

                  // Only index 0 and 1 have names; any other index shows "-".
                  if (gpiprm.index == 0)
                      result = "IN1";
                  else
                      if (gpiprm.index == 1)
                          result = "IN2";
                      else
                          result = "-";
                  break;
              // Walks each channel in turn, inputs then outputs, and prefixes each name with the
              // side and channel letter, e.g. "INPA.PILOTFAIL,OUTB.MUTE". An empty list becomes
              // "-".
              case CONDITION.StateFlag:
                  GPOPRM_STATEFLAGS stateflagsprm = DEVICE.CopyFromByteArray<GPOPRM_STATEFLAGS>(prm, 0);
                  result = "";
                  for (int i = 0; i < szflags.Length; i++)
                  {
                      if (BIT.getonebit(ref stateflagsprm.device, i) == true)
                      {
                          if (result.Length != 0)
                              result += ",";
                          result += szflags[i];
                      }
                  }
                  for (int c = 0; c < 2; c++)
                  {
                      for (int i = 0; i < szinputflags.Length; i++)
                      {
                          if (BIT.getonebit(ref stateflagsprm.channel[c].ic, i) == true)
                          {
                              if (result.Length != 0)
                                  result += ",";
                              if (c == 0)
                                  result += "INPA.";
                              else
                                  result += "INPB.";
                              result += szinputflags[i];
                          }
                      }
                      for (int i = 0; i < szoutputflags.Length; i++)
                      {
                          if (BIT.getonebit(ref stateflagsprm.channel[c].oc, i) == true)
                          {
                              if (result.Length != 0)
                                  result += ",";
                              if (c == 0)
                                  result += "OUTA.";
                              else
                                  result += "OUTB.";
                              result += szoutputflags[i];
                          }
                      }
                  }
                  if (result.Length == 0)
                      result = "-";
                  break;
              case CONDITION.Memoflag:
                  // value and mask bits are shown as separate lists, each "-" when BIT.ToString
                  // reports "NONE".
                  GPOPRM_MEMO memoprm = DEVICE.CopyFromByteArray<GPOPRM_MEMO>(prm, 0);
                  result = "set: ";
                  string set = BIT.ToString(ref memoprm.value, memoprm.value.Length * 8);
                  if (set == "NONE")
                      result += "-";
                  else
                      result += set;
                  result += " mask: ";
                  set = BIT.ToString(ref memoprm.mask, memoprm.mask.Length * 8);
                  if (set == "NONE")
                      result += "-";
                  else
                      result += set;
                  break;

              // Factory presets come first with an "F0" prefix, then user presets. The code treats
              // a findonebitset result above -1 as a set user bit. A position up to 9 selects the
              // padded "U0" prefix, otherwise "U". A comma separates the two parts only when both
              // produced text. With neither, the result is "-".
              case CONDITION.Preset:
                  GPOPRM_PRESET presetprm = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(prm, 0);
                  string s;
                  s = BIT.ToString(ref presetprm.factory, presetprm.factory.Length * 8);
                  if (s != "NONE")
                      result = "F0" + s;

                  int i2 = BIT.findonebitset(ref presetprm.user, presetprm.user.Length * 8);
                  if (i2 > -1)
                  {
                      s = BIT.ToString(ref presetprm.user, presetprm.user.Length * 8);
                      if ((s != "NONE") && (result.Length != 0)) result += ",";
                      if (i2 <= 9)
                          result += "U0";
                      else
                          result += "U";
                      result += s;
                  }
                  if (result.Length == 0)
                      result = "-";
                  break;
          }
          return result;
      }


   }
   
}
