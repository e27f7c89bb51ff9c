using System;
using System.IO;
using AutoGasLib;
using Xunit;

namespace AutoGasLib.Tests
{
    public class LibraryCallsTests
    {
        [Fact]
        public void GasLoggerWritesHeaderOnceThenOneLinePerReading()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".log");
            GasLogger logger = new GasLogger();
            logger.Enabled = true;
            logger.LogData(new GasBenchDataType(), new SmokeDataType());
            Assert.False(File.Exists(file));

            logger.Start(file);
            logger.LogData(new GasBenchDataType(), new SmokeDataType());
            logger.LogData(new GasBenchDataType(), new SmokeDataType());
            string[] lines = File.ReadAllLines(file);
            File.Delete(file);

            Assert.Equal(3, lines.Length);
            Assert.StartsWith("Ticks\tDate\tTime\t", lines[0]);
            Assert.Equal(GasLoggerStatus.Logging, logger.status);
        }

        [Fact]
        public void FreqBlockTakesRpmFromTheFirstPeakInRange()
        {
            FreqBlock block = new FreqBlock(4);
            block.setRpmRange(500, 3000);
            block.Add(10, 50);   // below 500 rpm
            block.Add(30, 3);    // under the noise level
            block.Add(40, 20);
            FreqPoint peak = block.CalcRpmPeakFreq();

            Assert.Equal(40, peak.freq);
            Assert.Equal(1200f, FreqBlock.GetRpm(peak, 4));
            Assert.Equal(100f, block.RpmToFreq(3000));
        }

        [Fact]
        public void SmokeCertificateSavedAndOpenedKeepsItsSerialNumbers()
        {
            SmokeCalibCert cert = new SmokeCalibCert();
            cert.benchSerialNo = "B0042";
            cert.deviceInfo.serialNo = "00042";
            cert.points.Add(new SmokeCalibCertPoint(50f, 50.2f, 50f));
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".cert");
            Assert.Equal(CalibrationDb.CalibDbReturnCodes.OK, CalibrationDb.SaveCertificate(cert, false, out file, file));

            SmokeCalibCert opened = new SmokeCalibCert();
            Assert.Equal(CalibrationDb.CalibDbReturnCodes.OK, new CalibrationDb().OpenCertificate(file, opened));
            File.Delete(file);
            Assert.Equal("B0042", opened.benchSerialNo);
            Assert.Equal("00042", opened.deviceInfo.serialNo);
        }

        [Fact]
        public void MacAddresses()
        {
            Assert.Equal(new byte[] { 0x00, 0x1A, 0x2B, 0x3C, 0x4D, 0x5E }, MacAddressInfo.MacStringToBytes("001A2B3C4D5E"));
            Assert.Equal(new byte[6], MacAddressInfo.MacStringToBytes("12"));
            // The .NET interface list works under Mono; WMI (the PnP table) does not.
            var nics = MacAddressReader.GetMacAddressesNic();
            Assert.True(nics == null || nics.TrueForAll(n => n.physicalAddress != null));
        }

        [Fact]
        public void LicenceCodesThatAreMalformedOrFailTheirCheckAreNotValid()
        {
            Assert.False(Licensing.FromActivationCode("").IsValid);
            Assert.False(Licensing.FromActivationCode("not-a-code").IsValid);
            // Nine bytes whose check does not match.
            Assert.False(Licensing.FromActivationCode(Base32.Encode(new byte[] { 0x0C, 1, 0, 0, 0, 0, 0, 0, 0 })).IsValid);
            Assert.False(Licensing.IsDeviceRegistered(123456789));
        }
    }
}
