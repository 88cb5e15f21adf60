// Stand-in for the Windows named kernel mutex that Program.Main (012) takes to allow one running copy.
// Mono keeps a named System.Threading.Mutex inside one process, so a second copy would never see the first.
// This class, in the program's own namespace, is found before System.Threading.Mutex by Program's unchanged
// code; it holds a lock on a file named after the mutex in the temp folder, which the OS keeps across
// processes and releases when the holder closes it or ends.
using System.IO;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    internal sealed class Mutex
    {
        private FileStream m_lockFile;

        /// <summary>
        /// Opens the named mutex; with initiallyOwned true, createdNew tells whether this call got it, i.e.
        /// no other process holds it.
        /// </summary>
        public Mutex(bool initiallyOwned, string name, out bool createdNew)
        {
            m_lockFile = new FileStream(Path.Combine(Path.GetTempPath(), name + ".mutex"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            createdNew = true;
            if (initiallyOwned)
            {
                try
                {
                    m_lockFile.Lock(0, 1);
                }
                catch (IOException)
                {
                    createdNew = false;
                }
            }
        }

        /// <summary>
        /// Releases the mutex.
        /// </summary>
        public void Close()
        {
            m_lockFile.Dispose();
        }
    }
}
