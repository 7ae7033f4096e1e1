/*
 * Checks the CRC class against known checksums of one nine-byte input through its stream, reader,
 * file and byte-by-byte paths. Each test builds its own CRC, sets it up by enum or InitCustom,
 * then compares the result.
 */
using System;
using System.IO;
using Xunit;

// Every read of CRC.crc waits 7 seconds, so each engine is read once and each test reads little.
public class CrcTests
{
    static readonly byte[] Check = { 0x31, 0x32, 0x33, 0x34, 0x35, 0x36, 0x37, 0x38, 0x39 };

    [Fact]
    public void StreamGivesCrc32AndInitStartsAfresh()
    {
        CRC crc = new CRC(CRC.CRCalgorithm.CRC32);
        Assert.Equal(0xCBF43926u, crc.GetStreamCrc(new MemoryStream(Check)));
        // The second read must match the first, which shows Init clears the state left by the
        // earlier read.
        crc.Init(CRC.CRCalgorithm.CRC32);
        Assert.Equal(0xCBF43926u, crc.GetStreamCrc(new MemoryStream(Check)));
    }

    [Fact]
    public void BinaryReaderGoesThroughCcittEngine()
    {
        CRC crc = new CRC(CRC.CRCalgorithm.CRC16_kermit);
        Assert.Equal(0x2189u, crc.GetStreamCrc(new BinaryReader(new MemoryStream(Check))));
    }

    [Fact]
    public void FileCrc()
    {
        string fileName = Path.GetTempFileName();
        File.WriteAllBytes(fileName, Check);
        CRC crc = new CRC(CRC.CRCalgorithm.CRC16_ccitt_29B1);
        Assert.Equal(0x29B1u, crc.GetFileCrc(fileName));
        File.Delete(fileName);
    }

    [Fact]
    public void ByteByByteOnWidth24()
    {
        CRC crc = new CRC(CRC.CRCalgorithm.CRC24);
        foreach (byte b in Check)
            crc.crcNext(b);
        // Bytes fed one at a time leave the result in the crc field, read here with no final call.
        Assert.Equal(0x21CF02u, crc.crc);
    }

    [Fact]
    public void InitCustomVariant1UsesCcittEngine()
    {
        CRC crc = new CRC();
        crc.InitCustom(1, 16, 0x8005, true, true, 0, 0);
        Assert.Equal(0xBB3Du, crc.GetStreamCrc(new MemoryStream(Check)));
    }

    [Fact]
    public void InitCustomVariant2UsesIso13239Engine()
    {
        CRC crc = new CRC(CRC.CRCalgorithm.CRC8);
        // InitCustom replaces the setup the constructor chose.
        crc.InitCustom(2, 16, 0x8408, false, false, 0xFFFFFFFF, 0xFFFFFFFF);
        Assert.Equal(0x906Eu, crc.GetStreamCrc(new MemoryStream(Check)));
    }

    [Fact]
    public void CustomValuesAreRefused()
    {
        CRC crc = new CRC();
        // Assert.Throws matches the exact type, so each call must throw the base Exception itself.
        Assert.Throws<Exception>(() => crc.InitCustom(3, 16, 0x8408, true, true, 0, 0));
        Assert.Throws<Exception>(() => crc.Init(CRC.CRCalgorithm.CRC_custom));
        Assert.Throws<Exception>(() => crc.Init(CRC.CRCalgorithm.CRC_custom2));
    }
}
