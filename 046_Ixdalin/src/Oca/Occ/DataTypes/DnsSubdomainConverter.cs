/*
 * Converts a native subdomain list into a read-only managed collection by walking fixed 68-byte
 * elements.
 */
namespace Oca.Occ.DataTypes
{
    using Ixdalin.Omneo.DataTypes;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;

    internal static class DnsSubdomainConverter
    {
        public static unsafe ReadOnlyCollection<OmneoDnsSubdomain> ConvertNativeToManaged(global::NativeDnsSubdomainList* native)
        {
            byte* nativeRef = (byte*)native;

            ushort count;
            List<OmneoDnsSubdomain> list = new List<OmneoDnsSubdomain>();
            
            count = 0;
            // The int at offset 4 is the start address and the int at offset 8 is the end address;
            // their difference divided by 68 gives the count, so a difference of 204 yields three
            // entries and equal values yield an empty collection.
            while (count < (ushort)((*(int*)(nativeRef + 8) - *(int*)(nativeRef + 4)) / 68))
            {
                // Each element sits at the start address plus count times 68; the explicit cast
                // wraps it as a managed OmneoDnsSubdomain.
                global::OmneoDnsSubdomain* value = (global::OmneoDnsSubdomain *)((count * 68) + *(int*)(nativeRef + 4));
                list.Add((OmneoDnsSubdomain)value);
                count += 1;
            }
            return new ReadOnlyCollection<OmneoDnsSubdomain>(list);
        }
    }
}
