/*
 * Prints CRC checksums of the file named by the first argument and of a nine-byte in-memory
 * buffer, once for each non-custom CRC algorithm, then for the same bytes fed one at a time, then
 * for a sweep of custom parameter sets. A single CRC instance is shared throughout, so each
 * computation is preceded by Init or InitCustom to reset its state.
 */
using System;
using System.IO;

class CSharpCrcTest
{
    [STAThread]
    static void Main(string[] args)
    {
        // Without a file name nothing is computed; the program just prints a message and exits.
        if (args.Length < 1)
        {
            Console.WriteLine("Sorry, no arguments");
            return;
        }
        CRC crc = new CRC(CRC.CRCalgorithm.CRC32);
        UInt32 value = 0;
        string fileName = args[0];

        Console.WriteLine("\nFile checksum: {0}\n-------------------------------------\n", fileName);
        // The same tag list drives both the file loop and the stream loop, so their outputs line
        // up algorithm by algorithm.
        Array tags = Enum.GetValues(typeof(CRC.CRCalgorithm));
        foreach (CRC.CRCalgorithm tag in tags)
        {
            // CRC_custom and CRC_custom2 take their parameters from InitCustom, and Init refuses
            // them, so both are skipped.
            if (tag != CRC.CRCalgorithm.CRC_custom && tag != CRC.CRCalgorithm.CRC_custom2)
            {
                crc.Init(tag);
                value = crc.GetFileCrc(fileName);
                Console.WriteLine("Algorithm: {0}, value: 0x{1:X8}", tag.ToString(), value);
            }
        }

        Console.WriteLine("\nMemory binary stream checksum\n-------------------------------------\n");
        byte[] binaryValues = new byte[] { 0x31, 0x32, 0x33, 0x34, 0x35, 0x36, 0x37, 0x38, 0x39 };
        MemoryStream ms = null;
        BinaryReader binaryReader = null;

        foreach (CRC.CRCalgorithm tag in tags)
        {
            if (tag != CRC.CRCalgorithm.CRC_custom && tag != CRC.CRCalgorithm.CRC_custom2)
            {
                crc.Init(tag);
                // A fresh stream is needed on every pass because reading moves the stream to its
                // end, and a reused one would yield no bytes.
                ms = new MemoryStream(binaryValues);
                binaryReader = new BinaryReader(ms);
                value = crc.GetStreamCrc(binaryReader);
                Console.WriteLine("Algorithm: {0}, value: 0x{1:X8}", tag.ToString(), value);
            }
        }
        crc.Init(CRC.CRCalgorithm.CRC32);

        // These are the same nine bytes as binaryValues, so this result can be compared with the
        // stream's CRC32 line above.
        for (byte i = 0x31; i <= 0x39; ++i)
            crc.crcNext(i);
        value = crc.crc;
        Console.WriteLine("\n-------------------------------------\nByte by byte, CRC32: 0x{0:X8}\r\n", value);


Console.WriteLine("\r\nnow we will enumerate all possible combinations for one polynom\r\n");

        // The five nested two-way loops give 2 × 2 × 2 × 2 × 2 = 32 runs over the same buffer, one
        // for each combination of variant, input and output reflection, final XOR and initial
        // value.
        for (int variant = 1; variant <= 2; variant++)
        {
            for (int rIn = 0; rIn <= 1; rIn++)
            {
                bool reflIn = (rIn == 0 ? false : true);
                for (int rOut = 0; rOut <= 1; rOut++)
                {
                    bool reflOut = (rOut == 0 ? false : true);
                    for (int XOM = 0; XOM <= 1; XOM++)
                    {
                        UInt32 xor = (XOM == 0 ? 0x00000000 : 0xFFFFFFFF);
                        for (int IV = 0; IV <= 1; IV++)
                        {
                            UInt32 iv = 0;
                            if (IV != 0)
                                iv = 0xFFFFFFFF;
                            crc.InitCustom(variant, 16, 0x8408, reflIn, reflOut, xor, iv);
                            ms = new MemoryStream(binaryValues);
                            binaryReader = new BinaryReader(ms);
                            value = crc.GetStreamCrc(binaryReader);
                            Console.WriteLine("variant: {0}, rIn: {1}, rOut: {2}, XOM: {3}, IV: {4}, CRC: 0x{5:X8}", variant, rIn, rOut, XOM, IV, value);
                        }
                    }
                }
            }
        }
    }
}
