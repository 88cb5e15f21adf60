/*
 * Checks the value semantics of OCA/OCP data types: equality operators, Equals and GetHashCode
 * agreeing, null operands, copy constructors, and round trips through BinaryFormatter. It also
 * covers building a system interface id from reported interface data, the properties of connect
 * parameters, and the text form of object numbers.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using Ixdalin.CAP.OCP.Data;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Ocp1;
using Xunit;

namespace Oca.Tests
{
    public class DataTypeTests
    {
        [Fact]
        public void NetworkAddressEqualityAndSerialization()
        {
            var a = new Ocp1NetworkAddress(new OcaString("127.0.0.1"), (OcaUint16)6708);
            var same = new Ocp1NetworkAddress(new OcaString("127.0.0.1"), (OcaUint16)6708);
            var otherPort = new Ocp1NetworkAddress(new OcaString("127.0.0.1"), (OcaUint16)6709);
            // a and same are separate instances, so this == compares content, not references.
            // otherPort differs only in its port.
            Assert.True(a == same);
            Assert.True(a.Equals(new Ocp1NetworkAddress(a)));
            Assert.Equal(a.GetHashCode(), same.GetHashCode());
            Assert.True(a != otherPort);
            // Comparing with null gives false, and null == null gives true, so the operators
            // accept null operands without throwing.
            Assert.False(a == null);
            Assert.True((Ocp1NetworkAddress)null == null);

            // The stream is rewound to 0 before Deserialize, so reading starts at the serialized
            // data rather than at its end.
            var formatter = new BinaryFormatter();
            var stream = new MemoryStream();
            formatter.Serialize(stream, a);
            stream.Position = 0;
            var copy = (Ocp1NetworkAddress)formatter.Deserialize(stream);
            // The deserialized object is a new instance that still compares equal by value.
            Assert.True(copy == a);
            Assert.Equal("127.0.0.1", copy.DestinationHostOrIPAddress.Value);
        }

        [Fact]
        public void SystemInterfaceIdsAndConnectParameters()
        {
            var id = new Ocp1NetworkSystemInterfaceID(3u);
            Assert.Equal(3u, (uint)id.InterfaceIndex);
            Assert.True(id == new Ocp1NetworkSystemInterfaceID(id));
            Assert.True(id != new Ocp1NetworkSystemInterfaceID(4u));
            // CreateFromBase converts the reported id. The test checks that the IP address carries
            // over and the MAC address stays six bytes long.
            var reported = new Oca.Occ.DataTypes.Network.OcaNetworkSystemInterfaceID(1, "127.0.0.1", new byte[] { 0, 0x1C, 0x44, 0, 0, 1 });
            Ocp1NetworkSystemInterfaceID fromBase = Ocp1NetworkSystemInterfaceID.CreateFromBase(reported);
            Assert.Equal("127.0.0.1", fromBase.IpAddress.Value);
            Assert.Equal(6, fromBase.MacAddress.GetValue().Length);

            // Only the port, the Secure flag and the protocol type are checked. The fourth
            // argument is null.
            var parameters = new Ocp1ConnectParameters(new OcaString("dev"), (OcaUint16)9471, SocketNetworkProtocolType.TCP, null, new OcaString("dev"), true, new OcaString("id"));
            Assert.Equal((ushort)9471, (ushort)parameters.Port);
            Assert.True(parameters.Secure);
            Assert.Equal(SocketNetworkProtocolType.TCP, parameters.SocketNetworkProtocolType);
        }

        [Fact]
        public void Aes67ServiceIdEqualityAndSerialization()
        {
            var id = new Oca.Aes67.DataTypes.OcaMediaTransportNetworkAes67ServiceID(new OcaString("stream-1"));
            // Equality depends on the service id string: same text is equal, different text is
            // not.
            Assert.True(id == new Oca.Aes67.DataTypes.OcaMediaTransportNetworkAes67ServiceID(new OcaString("stream-1")));
            Assert.True(id != new Oca.Aes67.DataTypes.OcaMediaTransportNetworkAes67ServiceID(new OcaString("stream-2")));

            var formatter = new BinaryFormatter();
            var stream = new MemoryStream();
            formatter.Serialize(stream, id);
            stream.Position = 0;
            Assert.True(id == (Oca.Aes67.DataTypes.OcaMediaTransportNetworkAes67ServiceID)formatter.Deserialize(stream));
        }

        [Fact]
        public void OcpSessionIdsAndVersionText()
        {
            // Session 0 equals SessionID.INVALID, and an invalid object number prints as "0".
            Assert.True(SessionID.INVALID == (SessionID)(ushort)0);
            Assert.True((SessionID)(ushort)5 != SessionID.INVALID);
            Assert.Equal("0", OcpONo.INVALID.ToString());
            Assert.Equal("7", ((OcpONo)7u).ToString());
        }
    }
}
