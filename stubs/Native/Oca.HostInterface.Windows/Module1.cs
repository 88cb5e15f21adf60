// Stand-in for the native half of Oca.HostInterface.Windows (052): the platform functions the Windows factories
// call (byte order, selectable sets, platform event queue, timers, reset marks) and the factories' constructors
// and native resources, in plain managed code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;

/// <summary>Native event handler interfaces the factories hand platform events to.</summary>
internal static class DanteNodeHelper { public struct IDanteNodeChangedEventHandler { } }
internal static class OcfConfigurationHelper { public struct IConfigurationChangedEventHandler { } }
internal static class Ocp1NetworkHelper { public struct INetworkChangedEventHandler { } }

internal static unsafe class Module1
{
    private static readonly object s_lock = new object();
    private static readonly Queue<KeyValuePair<int, IntPtr>> s_events = new Queue<KeyValuePair<int, IntPtr>>();
    private static readonly Dictionary<IntPtr, HashSet<int>> s_sets = new Dictionary<IntPtr, HashSet<int>>();
    private static int s_lastSet;

    public static ushort ConvertToNetworkByteOrderShort(ushort v) => (ushort)IPAddress.HostToNetworkOrder((short)v);
    public static uint ConvertToNetworkByteOrderLong(uint v) => (uint)IPAddress.HostToNetworkOrder((int)v);
    public static ulong ConvertToNetworkByteOrderLongLong(ulong v) => (ulong)IPAddress.HostToNetworkOrder((long)v);
    public static ushort ConvertToHostByteOrderShort(ushort v) => (ushort)IPAddress.NetworkToHostOrder((short)v);
    public static uint ConvertToHostByteOrderLong(uint v) => (uint)IPAddress.NetworkToHostOrder((int)v);
    public static ulong ConvertToHostByteOrderLongLong(ulong v) => (ulong)IPAddress.NetworkToHostOrder((long)v);

    /// <summary>The factory's reset calls; no part marks an upgrade or soft-resets the host, so they hold nothing.</summary>
    public static void MarkUpgradeOnReset(bool secureOnly) { }

    public static void HostInterfaceSoftReset() { }

    /// <summary>Queues a platform event for GetFirstPendingPlatformEvent and wakes a waiting SelectObjects.</summary>
    public static void PostEvent(int eventID, IntPtr eventData)
    {
        lock (s_lock)
        {
            s_events.Enqueue(new KeyValuePair<int, IntPtr>(eventID, eventData));
            Monitor.PulseAll(s_lock);
        }
    }

    public static bool SelectGetEvent(int* eventID, byte** eventData)
    {
        lock (s_lock)
        {
            if (s_events.Count == 0) return false;
            KeyValuePair<int, IntPtr> e = s_events.Peek();
            *eventID = e.Key;
            *eventData = (byte*)e.Value;
            return true;
        }
    }

    public static void SelectRemoveFirstEvent()
    {
        lock (s_lock) if (s_events.Count > 0) s_events.Dequeue();
    }

    public static void* CreateSelectableSet()
    {
        lock (s_lock)
        {
            var id = (IntPtr)(++s_lastSet);
            s_sets[id] = new HashSet<int>();
            return (void*)id;
        }
    }

    public static void AddToSelectableSet(void* set, int descriptor)
    {
        lock (s_lock) { HashSet<int> s; if (s_sets.TryGetValue((IntPtr)set, out s)) s.Add(descriptor); }
    }

    public static bool SelectableSetContains(void* set, int descriptor)
    {
        lock (s_lock) { HashSet<int> s; return s_sets.TryGetValue((IntPtr)set, out s) && s.Contains(descriptor); }
    }

    public static void DestroySelectableSet(void* set)
    {
        lock (s_lock) s_sets.Remove((IntPtr)set);
    }

    /// <summary>
    /// Waits until a platform event is pending (PostEvent) or the timeout (ms) ends and reports the pending events;
    /// no native sockets are watched, so no descriptor is ever ready (0).
    /// </summary>
    public static int SelectObjects(int fdMax, void* readSet, void* writeSet, void* exceptSet, int timeout, uint* nrEvents)
    {
        lock (s_lock)
        {
            int end = Environment.TickCount + timeout;
            for (int left = timeout; s_events.Count == 0 && left > 0; left = end - Environment.TickCount)
            {
                Monitor.Wait(s_lock, left);
            }
            *nrEvents = (uint)s_events.Count;
        }
        return 0;
    }

    public static int HostInterfaceGetLastSelectError() => 0;

    public static void ThreadSleep(int interval) { Thread.Sleep(interval); }

    public static uint GetTickCount() => (uint)Environment.TickCount;

    public static void HandleDanteNodeEvent(DanteNodeHelper.IDanteNodeChangedEventHandler* handler, int eventID, byte* eventData) { }

    public static void HandleOcfConfigurationEvent(OcfConfigurationHelper.IConfigurationChangedEventHandler* handler, int eventID, byte* eventData) { }

    public static void HandleOcp1NetworkEvent(Ocp1NetworkHelper.INetworkChangedEventHandler* handler, int eventID, byte* eventData) { }
}

namespace Oca.HostInterface.Windows
{
    public partial class OcfHostInterfaceWindowsFactory
    {
        /// <summary>Factory of the OCF host of an application: its assembly, model GUID, name, the entropy that protects
        /// its stored keys and its host interface configuration file.</summary>
        public OcfHostInterfaceWindowsFactory(Assembly application, ulong modelGuid, string applicationName, byte[] entropy, string configFileName)
        {
            Application = application;
            ModelGuid = modelGuid;
            ApplicationName = applicationName;
            Entropy = entropy;
            ConfigFileName = configFileName;
        }

        ~OcfHostInterfaceWindowsFactory() { Dispose(false); }

        public Assembly Application { get; private set; }
        public ulong ModelGuid { get; }
        public string ApplicationName { get; }
        public byte[] Entropy { get; private set; }
        public string ConfigFileName { get; }

        private void ReleaseNativeResources()
        {
            Application = null;
            Entropy = null;
        }

        /// <summary>The key file: the configuration file name, in the user's application data folder unless it is a full path.</summary>
        private string KeyFile
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ConfigFileName); }
        }

        /// <summary>The keys of the key file, which holds them protected for the current user with the factory's entropy.</summary>
        public override Dictionary<string, byte[]> LoadPsks()
        {
            Dictionary<string, byte[]> psks = new Dictionary<string, byte[]>();
            if (File.Exists(KeyFile))
            {
                byte[] data = ProtectedData.Unprotect(File.ReadAllBytes(KeyFile), Entropy, DataProtectionScope.CurrentUser);
                using (BinaryReader reader = new BinaryReader(new MemoryStream(data)))
                {
                    for (int count = reader.ReadInt32(); count > 0; count--)
                    {
                        psks.Add(reader.ReadString(), reader.ReadBytes(reader.ReadInt32()));
                    }
                }
            }
            return psks;
        }

        /// <summary>Writes the keys to the key file, protected for the current user with the factory's entropy.</summary>
        public override void StorePsks(Dictionary<string, byte[]> psks)
        {
            MemoryStream data = new MemoryStream();
            using (BinaryWriter writer = new BinaryWriter(data))
            {
                writer.Write(psks.Count);
                foreach (KeyValuePair<string, byte[]> psk in psks)
                {
                    writer.Write(psk.Key);
                    writer.Write(psk.Value.Length);
                    writer.Write(psk.Value);
                }
            }
            File.WriteAllBytes(KeyFile, ProtectedData.Protect(data.ToArray(), Entropy, DataProtectionScope.CurrentUser));
        }
    }

    public partial class Ocp1HostInterfaceWindowsFactory
    {
        public Ocp1HostInterfaceWindowsFactory() { }

        ~Ocp1HostInterfaceWindowsFactory() { Dispose(false); }

        private void ReleaseNativeResources() { }
    }

    public partial class DanteHostInterfaceWindowsFactory
    {
        public DanteHostInterfaceWindowsFactory() { }

        ~DanteHostInterfaceWindowsFactory() { Dispose(false); }

        private void ReleaseNativeResources() { }
    }
}
