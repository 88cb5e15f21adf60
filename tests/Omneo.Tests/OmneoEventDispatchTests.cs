/*
 * Checks that OmneoOcp1NetworkEventHandler turns a call to InternalOnCurrentDeviceTypeChanged into
 * a CurrentDeviceTypeChanged event. The event has the handler as sender and carries the session
 * id, emitter number, device type and change type it was given.
 */
using System.Collections.Generic;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Events;
using Oca.Occ.DataTypes.EventSubscription;
using Xunit;

namespace Omneo.Tests
{
    public class OmneoEventDispatchTests
    {
        [Fact]
        public unsafe void NativeDeviceTypeNotificationIsRaisedAsEventWithItsData()
        {
            var handler = new OmneoOcp1NetworkEventHandler();
            var raised = new List<KeyValuePair<object, OmneoCurrentDeviceTypeChangedEventArgs>>();
            handler.CurrentDeviceTypeChanged += (s, e) => raised.Add(new KeyValuePair<object, OmneoCurrentDeviceTypeChangedEventArgs>(s, e));

            // Passes session 5 and emitter 17. The null second argument results in a context whose
            // Data is empty, as the last assert checks.
            handler.InternalOnCurrentDeviceTypeChanged(5, null, 17, OmneoDeviceType.Undefined, (OcaPropertyChangeType)1);

            var only = Assert.Single(raised);
            Assert.Same(handler, only.Key);
            Assert.Equal((ushort)5, (ushort)only.Value.SessionID);
            Assert.Equal(17u, (uint)only.Value.EmitterONo);
            Assert.Equal(OmneoDeviceType.Undefined, only.Value.CurrentDeviceType);
            Assert.Equal((OcaPropertyChangeType)1, only.Value.ChangeType);
            Assert.Empty(only.Value.Context.Data);
        }
    }
}
