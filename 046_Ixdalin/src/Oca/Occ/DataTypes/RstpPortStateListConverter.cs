/*
 * Converts a native list of RSTP port state records into a read-only managed collection, wrapping
 * each native element in OmneoRstpPortStateInformation.
 */
namespace Oca.Occ.DataTypes
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    
    using Oca;
    using Oca.Occ;
    using Oca.Occ.DataTypes;
    using Ixdalin.Omneo.DataTypes.Diagnostics;
    
    internal static class RstpPortStateListConverter
    {
        /// <summary>
        /// The element count is the typed pointer difference between m_items_end and m_items, so
        /// three records give 3. The count is narrowed to ushort, so above 65535 it wraps. Each
        /// list entry wraps a pointer into the native array through the explicit operator.
        /// </summary>
        public static unsafe ReadOnlyCollection<OmneoRstpPortStateInformation> ConvertNativeToManaged(global::NativeRstpPortStateList* native)
        {
            List<OmneoRstpPortStateInformation> list = new List<OmneoRstpPortStateInformation>();
            unsafe
            {
                global::Natives.OmneoRstpPortStateInformation* itemArray = native->m_items;
                ushort itemArrayLength = (ushort)(native->m_items_end - native->m_items);
                for (ushort index = 0; index < itemArrayLength; index++)
                {
                    list.Add((OmneoRstpPortStateInformation)(itemArray + index));
                }
            }
            // The read-only wrapper stops callers from adding or removing entries.
            return new ReadOnlyCollection<OmneoRstpPortStateInformation>(list);
        }
    }
}
