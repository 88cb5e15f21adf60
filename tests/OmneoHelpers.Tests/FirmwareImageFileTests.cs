/*
 * Checks how FirmwareImageFile reads container files that CapfwTestFile writes into a per-test
 * temp folder. Each test builds a two-image file with TwoImages, writes it to disk, and loads it
 * back. The loaded header and image list must match what was written, and image data is present
 * only on a full load. RefusesFile spoils one part of the file per case and expects Load to return
 * null instead of throwing.
 */
using System;
using System.IO;
using System.Linq;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareImageHandling;
using Xunit;

namespace OmneoHelpers.Tests
{
    public class FirmwareImageFileTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own empty folder, which
        /// Dispose deletes with everything in it.
        /// </summary>
        private readonly string m_dir = Path.Combine(Path.GetTempPath(), "capfw-" + Guid.NewGuid().ToString("N"));
        private readonly byte[] m_application = Payload(1000, 1);
        private readonly byte[] m_gateware = Payload(77, 2);

        public FirmwareImageFileTests()
        {
            Directory.CreateDirectory(m_dir);
        }

        public void Dispose()
        {
            Directory.Delete(m_dir, true);
        }

        /// <summary>
        /// A fixed seed gives the same bytes on every call, so expected and loaded data can be
        /// compared byte for byte.
        /// </summary>
        internal static byte[] Payload(int length, int seed)
        {
            byte[] data = new byte[length];
            new Random(seed).NextBytes(data);
            return data;
        }

        private CapfwTestFile TwoImages()
        {
            CapfwTestFile file = new CapfwTestFile();
            // The order of these calls is the upload order that LoadsHeadersOnly expects:
            // application first, then gateware.
            file.AddImage((ushort)OmneoComponent.MainApplication, "2.0.1", m_application);
            file.AddImage((ushort)OmneoComponent.Gateware, "3.1", m_gateware);
            return file;
        }

        [Fact]
        public void LoadsHeadersOnly()
        {
            string path = TwoImages().Write(Path.Combine(m_dir, "fw.capfw"));

            // The second argument asks for headers only, so image data is not loaded and GetData
            // returns null.
            using (FirmwareImageFile file = FirmwareImageFile.Load(path, true))
            {
                Assert.Equal("Test model", file.Header.ModelName);
                Assert.Equal(42UL, file.Header.LeadingModelId);
                Assert.Equal(new[] { OmneoComponent.MainApplication, OmneoComponent.Gateware }, file.Header.UploadOrder.ToArray());
                Assert.Equal(2, file.Header.NumberOfImages);
                Assert.Equal("3.1", file[1].Header.Version);
                Assert.Null(file[0].GetData());
            }
        }

        [Fact]
        public void LoadsFullContentsDecrypted()
        {
            TwoImages().Write(Path.Combine(m_dir, "fw.capfw"));

            // The extension is added when it is missing
            using (FirmwareImageFile file = FirmwareImageFile.Load(Path.Combine(m_dir, "fw")))
            {
                // The loaded bytes must equal the plain payloads given to AddImage, so whatever
                // Write stores, Load must give back the original data.
                Assert.Equal(m_application, file[0].GetData());
                Assert.Equal(m_gateware, file[1].GetData());
            }
        }

        [Theory]
        [InlineData("crc")]
        [InlineData("signature")]
        [InlineData("unknown model group")]
        [InlineData("group without key")]
        [InlineData("newer version")]
        [InlineData("legacy version")]
        public void RefusesFile(string fault)
        {
            CapfwTestFile capfw = TwoImages();
            switch (fault)
            {
                case "crc": capfw.WrongCrc = true; break;
                case "signature": capfw.BadSignature = true; break;
                case "unknown model group": capfw.LeadingModelId = 9000; break;
                case "group without key": capfw.LeadingModelId = 1500; break;
                case "newer version": capfw.Version = 6; break;
                // A legacy-version case also empties the image and upload-order lists before
                // writing.
                case "legacy version": capfw.Version = 4; capfw.Images.Clear(); capfw.UploadOrder.Clear(); break;
            }
            string path = capfw.Write(Path.Combine(m_dir, "bad.capfw"));

            Assert.Null(FirmwareImageFile.Load(path));
        }
    }
}
