/*
 * Converts a native redundant device list into a read-only managed collection by walking fixed
 * 100-byte elements, the size OmneoRedundantUnicastDevice allocates.
 */
namespace Oca.Occ.DataTypes
{
    using Ixdalin.Omneo.DataTypes;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;

    internal static class RedundantUnicastDeviceConverter
    {
        public static unsafe ReadOnlyCollection<OmneoRedundantUnicastDevice> ConvertNativeToManaged(global::NativeRedundantDeviceList* native)
        {
            byte* nativeRef = (byte*)native;

            ushort count;
            List<OmneoRedundantUnicastDevice> list = new List<OmneoRedundantUnicastDevice>();
            
            count = 0;
            // The int at offset 4 is the start address and the int at offset 8 is the end address;
            // a difference of 300 gives three devices, and equal values give an empty collection.
            while (count < (ushort)((*(int*)(nativeRef + 8) - *(int*)(nativeRef + 4)) / 100))
            {
                // Each element sits at the start address plus count times 100; the explicit
                // operator wraps that pointer in a managed device.
                global::OmneoRedundantUnicastDevice* value = (global::OmneoRedundantUnicastDevice *)((count * 100) + *(int*)(nativeRef + 4));
                list.Add((OmneoRedundantUnicastDevice)value);
                count += 1;
            }
            return new ReadOnlyCollection<OmneoRedundantUnicastDevice>(list);
        }
    }
}
