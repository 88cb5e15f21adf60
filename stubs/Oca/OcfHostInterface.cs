// Stand-in for the outside OCA controller library (OCF host interface of Oca.HostInterface.Interfaces):
// the process-wide host singleton with its log sink and pre-shared-key store.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Oca.HostInterface.Interfaces
{
    /// <summary>Log levels of the OCF log; flags, so a log level mask is an OR of them.</summary>
    [Flags]
    public enum LogLevel
    {
        None = 0,
        Error = 1,
        Warning = 2,
        Info = 4,
        Debug = 8,
    }

    /// <summary>One log message of the OCF log.</summary>
    public partial class LogMessageEventArgs : EventArgs
    {
        public LogMessageEventArgs(LogLevel logLevel, string message)
        {
            LogLevel = logLevel;
            Message = message;
        }

        public LogLevel LogLevel { get; }

        public string Message { get; }
    }

    /// <summary>Platform factory the OCF host interface is initialized with.</summary>
    public abstract unsafe partial class OcfHostInterfaceFactory : IDisposable
    {
        public abstract void MarkUpgradeOnReset(bool bSecureOnly);
        public abstract void SoftReset();
        public abstract bool GetFirstPendingPlatformEvent(int* eventID, byte** eventData);
        public abstract void RemoveFirstPendingPlatformEvent();
        public abstract void HandleConfigurationEvent(void* eventHandler, int eventID, byte* eventData);
        public abstract void* CreateSelectableSet(ushort nrObjects);
        public abstract void AddToSelectableSet(void* platformSet, int descriptor);
        public abstract int SelectObjects(int fdMax, void* readSet, void* writeSet, void* exceptSet, int timeout, uint* nrEvents);
        public abstract int SelectError { get; }
        public abstract bool SelectableSetContains(void* platformSet, int descriptor);
        public abstract void DestroySelectableSet(void* platformSet);
        public abstract void ThreadSleep(int interval);
        public abstract uint TimerTickCount { get; }

        /// <summary>The pre-shared keys the platform keeps for this host; none where it keeps none.</summary>
        public virtual Dictionary<string, byte[]> LoadPsks() { return new Dictionary<string, byte[]>(); }

        /// <summary>Keeps the host's pre-shared keys on the platform; a platform that keeps none drops them.</summary>
        public virtual void StorePsks(Dictionary<string, byte[]> psks) { }

        public virtual void Dispose()
        {
        }
    }

    /// <summary>The OCF host interface: log and pre-shared keys of this host.</summary>
    public sealed partial class OcfHostInterface : IDisposable
    {
        /// <summary>Longest pre-shared key the TLS-PSK layer takes, in bytes.</summary>
        public const int MaximumPskLength = 64;

        private static readonly object s_lock = new object();
        private static OcfHostInterface s_instance;
        private static LogLevel s_logLevel = LogLevel.Error | LogLevel.Warning | LogLevel.Info;

        private readonly Dictionary<string, byte[]> m_psks = new Dictionary<string, byte[]>();

        private OcfHostInterface()
        {
        }

        public static OcfHostInterface Instance
        {
            get
            {
                lock (s_lock)
                {
                    return s_instance ?? (s_instance = new OcfHostInterface());
                }
            }
        }

        public OcfHostInterfaceFactory Factory { get; private set; }

        public event EventHandler<LogMessageEventArgs> LogMessage;

        /// <summary>Takes the factory and the keys it keeps.</summary>
        public void Initialize(OcfHostInterfaceFactory factory, int a, int b, int c, int d)
        {
            Factory = factory;
            lock (m_psks)
            {
                foreach (KeyValuePair<string, byte[]> psk in factory.LoadPsks()) m_psks[psk.Key] = psk.Value;
            }
        }

        public void Terminate()
        {
            Factory = null;
        }

        public void Dispose()
        {
            lock (s_lock)
            {
                if (ReferenceEquals(s_instance, this))
                {
                    s_instance = null;
                }
            }
        }

        public static void SetLogLevel(LogLevel logLevel)
        {
            s_logLevel = logLevel;
        }

        public static void LogError(string format, params object[] args) { Log(LogLevel.Error, format, args); }

        public static void LogWarning(string format, params object[] args) { Log(LogLevel.Warning, format, args); }

        public static void LogInfo(string format, params object[] args) { Log(LogLevel.Info, format, args); }

        /// <summary>Trace messages go out at the Debug level.</summary>
        public static void LogTrace(string format, params object[] args) { Log(LogLevel.Debug, format, args); }

        public static void Log(LogLevel level, string format, params object[] args)
        {
            if ((s_logLevel & level) == 0)
            {
                return;
            }
            string text = (args == null || args.Length == 0) ? format : string.Format(CultureInfo.InvariantCulture, format, args);
            OcfHostInterface host = Instance;
            host.LogMessage?.Invoke(host, new LogMessageEventArgs(level, text));
        }

        /// <summary>The key stored for the identity, or null.</summary>
        public byte[] GetPsk(string identity)
        {
            lock (m_psks)
            {
                byte[] key;
                return (identity != null && m_psks.TryGetValue(identity, out key)) ? (byte[])key.Clone() : null;
            }
        }

        /// <summary>Stores a key for an identity that has none yet.</summary>
        public bool AddPsk(string identity, byte[] key)
        {
            if (string.IsNullOrEmpty(identity) || key == null || key.Length == 0 || key.Length > MaximumPskLength)
            {
                return false;
            }
            lock (m_psks)
            {
                if (m_psks.ContainsKey(identity))
                {
                    return false;
                }
                m_psks.Add(identity, (byte[])key.Clone());
                Factory?.StorePsks(m_psks);
                return true;
            }
        }

        /// <summary>Removes the identity's key when it equals the given one.</summary>
        public bool RemovePsk(string identity, byte[] key)
        {
            lock (m_psks)
            {
                byte[] stored;
                if (identity == null || key == null || !m_psks.TryGetValue(identity, out stored) || !Equal(stored, key))
                {
                    return false;
                }
                m_psks.Remove(identity);
                Factory?.StorePsks(m_psks);
                return true;
            }
        }

        private static bool Equal(byte[] a, byte[] b)
        {
            if (a.Length != b.Length) return false;
            for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
            return true;
        }
    }
}
