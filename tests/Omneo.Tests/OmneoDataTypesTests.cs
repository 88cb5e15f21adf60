/*
 * Checks Omneo data types: model GUIDs built from the manufacturer code and a model id, value
 * equality and null handling of OmneoCrc, and equality and BinaryFormatter round trips of CRC
 * values and neighbor-discovery chassis ids.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.DataTypes.NeighborDiscovery;
using Oca.Occ.DataTypes;
using Xunit;

namespace Omneo.Tests
{
    public class OmneoDataTypesTests
    {
        [Fact]
        public void ModelGuidCarriesTheManufacturerCodeAndTheModelId()
        {
            // The GUID exposes the manufacturer and model parts separately. For the tool's model
            // id, the test expects a model code of 9.
            var guid = OmneoModel.CreateIxdalinModelGUID(OmneoModel.FirmwareUploadToolModelId);

            Assert.Equal((uint)OmneoModel.IxdalinManufacturerCode, guid.MfrCodeAsUInt32);
            Assert.Equal(9u, guid.ModelCodeAsUInt32);
            // Different model ids must give different GUIDs, including the two generations of the
            // same device family.
            Assert.NotEqual(guid, OmneoModel.CreateIxdalinModelGUID(OmneoModel.OmneoBrowserModelId));
            Assert.NotEqual(OmneoModel.CreateIxdalinModelGUID(OmneoModel.ArniDeviceCentosG1ModelId), OmneoModel.CreateIxdalinModelGUID(OmneoModel.ArniDeviceCentosG2ModelId));
        }

        [Fact]
        public void CrcComparesByValueAndNull()
        {
            // a and b hold the same value in separate instances, and c holds a different value.
            OmneoCrc a = new OmneoCrc(0xDEADBEEFu), b = new OmneoCrc(0xDEADBEEFu), c = new OmneoCrc(1u);

            Assert.True(a == b);
            Assert.True(a.Equals(b));
            Assert.Equal(a.GetHashCode(), b.GetHashCode());
            Assert.True(a != c);
            Assert.False(a == null);
            // Equals with an object that is not an OmneoCrc returns false rather than throwing.
            Assert.False(a.Equals("not a crc"));
            Assert.True((OmneoCrc)null == null);
        }

        [Fact]
        public void CrcSurvivesSerialization()
        {
            var formatter = new BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, new OmneoCrc(0x12345678u));
                stream.Position = 0;
                var copy = (OmneoCrc)formatter.Deserialize(stream);

                // The Crc property, cast to uint, gives back exactly the value passed to the
                // constructor.
                Assert.Equal(0x12345678u, (uint)copy.Crc);
                Assert.True(copy == new OmneoCrc(0x12345678u));
            }
        }

        [Fact]
        public void ChassisIdComparesSubtypeAndIdAndSurvivesSerialization()
        {
            // The subtype is cast from a number. Equality needs both the subtype and the id text
            // to match, as the two != checks show.
            var id = new OmneoNeighborDiscoveryChassisId((OmneoNeighborDiscoveryChassisIdSubType)4, new OcaString("00:1c:44:00:00:01"));

            Assert.True(id == new OmneoNeighborDiscoveryChassisId((OmneoNeighborDiscoveryChassisIdSubType)4, new OcaString("00:1c:44:00:00:01")));
            Assert.True(id != new OmneoNeighborDiscoveryChassisId((OmneoNeighborDiscoveryChassisIdSubType)7, new OcaString("00:1c:44:00:00:01")));
            Assert.True(id != new OmneoNeighborDiscoveryChassisId((OmneoNeighborDiscoveryChassisIdSubType)4, new OcaString("other")));
            using (var stream = new MemoryStream())
            {
                // Separate formatter instances are used to write and to read.
                new BinaryFormatter().Serialize(stream, id);
                stream.Position = 0;
                var copy = (OmneoNeighborDiscoveryChassisId)new BinaryFormatter().Deserialize(stream);

                Assert.Equal("00:1c:44:00:00:01", copy.ChassisId.Value);
                Assert.Equal((OmneoNeighborDiscoveryChassisIdSubType)4, copy.ChassisIdSubType);
                Assert.True(copy == id);
            }
        }
    }
}
