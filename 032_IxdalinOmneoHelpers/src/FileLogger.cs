/*
 * Writes log lines to a text file named by timestamp in a given folder, and starts a new file once
 * the current one passes 100 MiB, pruning older files with the same prefix. Every file switch goes
 * through CreateTextWriter, which first prunes history through FlushLogHistory and
 * GetSortedLogFiles, then opens a fresh appending writer. AddLogMessage and Shutdown share the
 * writer field under one lock. When the writer is null, because opening failed or Shutdown ran,
 * messages are dropped silently.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace Ixdalin.Omneo.Helpers
{
    public class FileLogger
    {
        private const int MAX_LOGS = 10;
        /// <summary>
        /// 100 * 1024 * 1024 = 104,857,600 bytes; the roll-over test in AddLogMessage is a strict
        /// greater-than against this.
        /// </summary>
        private const long MAX_LOGFILE_SIZE = 100 * 1024 * 1024;
        private const string OCA_LOG_FILE_EXTENSION = ".txt";
        private string m_logLocation;
        private string m_logPrefix;
        private TextWriter m_textWriter;
        /// <summary>
        /// Guards m_textWriter so a write, a roll-over and Shutdown never interleave.
        /// </summary>
        private readonly object m_writeLocker = new object();

        public string LogLocation
        {
            get { return m_logLocation; }
        }

        public string LogPrefix
        {
            get { return m_logPrefix; }
        }

        public FileLogger(string logLocation, string logPrefix)
        {
            m_logLocation = logLocation;
            m_logPrefix = logPrefix;
            // May leave the writer null if the folder or file cannot be opened; no exception
            // reaches the caller.
            m_textWriter = this.CreateTextWriter();
        }

        public void AddLogMessage(string message)
        {
            lock (m_writeLocker)
            if (m_textWriter != null)
            {
                m_textWriter.WriteLine(message);

                // The cast holds because CreateTextWriter only creates StreamWriter instances.
                // With AutoFlush on, the stream length already includes the line just written, so
                // the file that crosses the limit holds that last line.
                if (((StreamWriter)m_textWriter).BaseStream.Length > MAX_LOGFILE_SIZE)
                {
                    // reset logs
                    m_textWriter.Close();
                    // The new file gets a later tick count, so GetSortedLogFiles sorts it after
                    // the one just closed.
                    m_textWriter = this.CreateTextWriter();
                }
            }
        }

        public void Shutdown()
        {
            // stop logging, flush log and close the file 
            lock (m_writeLocker)
            if (m_textWriter != null)
            {
                m_textWriter.Close();
                // Nulling the writer turns later AddLogMessage and Shutdown calls into no-ops.
                m_textWriter = null;
            }
        }

        private TextWriter CreateTextWriter()
        {
            // Pruning runs before the new file exists, so up to ten older files are kept plus the
            // one opened here.
            this.FlushLogHistory();
            TextWriter textWriter = null;

            try
            {
                if (!Directory.Exists(m_logLocation))
                {
                    Directory.CreateDirectory(m_logLocation);
                }

                textWriter = new StreamWriter(Path.Combine(m_logLocation, string.Concat(m_logPrefix, DateTime.Now.Ticks.ToString(NumberFormatInfo.InvariantInfo), OCA_LOG_FILE_EXTENSION)), true);
                ((StreamWriter)textWriter).AutoFlush = true;
            }
            catch (IOException)
            {
                textWriter = null;
            }
            catch (UnauthorizedAccessException)
            {
                textWriter = null;
            }

            return textWriter;
        }

        private void FlushLogHistory()
        {
            // get a list of all the log files sorted out incremental timestamp order
            List<string> logFiles = FileLogger.GetSortedLogFiles(m_logLocation, m_logPrefix);

            //if there are too many logs, remove the oldest ones.
            if (logFiles.Count > MAX_LOGS)
            {
                while (logFiles.Count > MAX_LOGS)
                {
                    if (File.Exists(logFiles[0]))
                    {
                        try
                        {
                            File.Delete(logFiles[0]);
                        }
                        catch
                        {
                        }
                    }
                    // The entry is dropped even if deletion failed, so the loop always ends; an
                    // undeletable file is listed again on the next roll-over.
                    logFiles.RemoveAt(0);
                }
            }
        }

        private static List<string> GetSortedLogFiles(string location, string prefix)
        {
            List<string> sortedLogFiles = new List<string>();
            List<ulong> timestamps = new List<ulong>();

            if (Directory.Exists(location))
            {
                foreach (string filename in Directory.GetFiles(location, string.Format(CultureInfo.InvariantCulture, "*{0}", OCA_LOG_FILE_EXTENSION)))
                {
                    // filenames are in the format <prefix><timestamp>.<extension>, where
                    // timestamp is the number of ticks of the local time at which the file
                    // was created, which is the indicator we use to determine ordering--prefix/extension
                    // is just for convenience, so that others viewing the file know what
                    // type of data is in it.
                    string justFilename = Path.GetFileNameWithoutExtension(filename);
                    if (!string.IsNullOrEmpty(prefix))
                    {
                        // Replace removes every occurrence of the prefix, not only a leading one,
                        // and the rest must parse as an unsigned number. For example, prefix "log"
                        // turns "log12345" into "12345", while "log-old" leaves "-old", which
                        // fails to parse and is skipped.
                        justFilename = justFilename.Replace(prefix, string.Empty);
                    }
                    try
                    {
                        timestamps.Add(Convert.ToUInt64(justFilename, CultureInfo.InvariantCulture));
                    }
                    catch (FormatException)
                    {
                        // Ignore.
                    }
                    catch (OverflowException)
                    {
                        // Ignore.
                    }
                }

                // sort known timestamps
                timestamps.Sort();

                // fill array of filenames sorted by timestamp
                foreach (ulong timestamp in timestamps)
                {
                    // Paths are rebuilt from the parsed numbers joined with a backslash, not kept
                    // from GetFiles. Index 0 holds the smallest tick count, the oldest file.
                    sortedLogFiles.Add(string.Format(CultureInfo.InvariantCulture, "{0}\\{1}{2}{3}", location, prefix, timestamp, OCA_LOG_FILE_EXTENSION));
                }
            }

            return sortedLogFiles;
        }
    }
}
