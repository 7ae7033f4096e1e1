' Prints checksums of a file named on the command line under several CRC settings, then of a fixed
' nine-byte buffer, then of the same bytes fed in one at a time. A single CRC object is reused
' throughout. Each Init or InitCustom call reconfigures it before the next GetFileCrc or
' GetStreamCrc call, so each configure step must stay ahead of the compute step it applies to.
' Every result is printed as eight hex digits, whatever the CRC width.
Imports CRC

Module VbCrcTest

    Sub Main()
        ' GetCommandLineArgs puts the program path at index 0. The file name is therefore at index
        ' 1, and fewer than two elements means the user gave no argument.
        Dim args() As String = System.Environment.GetCommandLineArgs()
        Dim Fn As String
        Dim crcfn As UInteger


        ' Check for needed arguments
        If args.Length < 2 Then
            Console.WriteLine("Sorry, no arguments")
            Exit Sub
        End If

        Fn = args(1)
        Console.WriteLine("File: {0}", Fn)
        ' Constructing with CRC32 sets up the first file checksum, so no separate Init call comes
        ' before it.
        Dim crcCalc As New CRC(CRCalgorithm.CRC32)
        Console.WriteLine("")
        Console.WriteLine("File checksum")
        Console.WriteLine("-------------------------------------")

        crcfn = crcCalc.GetFileCrc(Fn)
        ' The X8 format pads to eight hex digits, so 16-bit and 8-bit results print with leading
        ' zeros.
        Console.WriteLine("CRC32:          0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16)
        crcfn = crcCalc.GetFileCrc(Fn)
        Console.WriteLine("CRC16: 0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_reversed)
        crcfn = crcCalc.GetFileCrc(Fn)
        Console.WriteLine("CRC16_reversed: 0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_ccitt)
        crcfn = crcCalc.GetFileCrc(Fn)
        Console.WriteLine("CRC16_ccitt:      0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_ccitt_29B1)
        crcfn = crcCalc.GetFileCrc(Fn)
        Console.WriteLine("CRC16_ccitt_29B1:      0x{0:X8}", crcfn)

        ' These custom settings are repeated before the buffer checksum further down, so the file
        ' section and the buffer section print a Custom value computed the same way.
        crcCalc.InitCustom(1, 16, 32773, True, True, 0, 0)
        crcfn = crcCalc.GetFileCrc(Fn)
        Console.WriteLine("Custom:      0x{0:X8}", crcfn)


        Console.WriteLine("")
        Console.WriteLine("Memory binary stream checksum")
        Console.WriteLine("-------------------------------------")
        ' Check memory binary stream
        Dim tmpBuffer() As Byte = New Byte(8) {49, 50, 51, 52, 53, 54, 55, 56, 57}
        crcCalc.Init(CRCalgorithm.CRC8)

        Dim ms As New System.IO.MemoryStream(tmpBuffer)
        Dim br As New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC8:          0x{0:X8}", crcfn)

        Dim i As Byte
        ' These sixteen calls go through every True/False pairing with 0 or 255 in the last two
        ' arguments. Nothing is read between them, so only the state left by the last call applies
        ' when the stream is read below.
        crcCalc.InitCustom(1, 8, 28, False, False, 0, 0)
        crcCalc.InitCustom(1, 8, 28, False, True, 0, 0)
        crcCalc.InitCustom(1, 8, 28, True, False, 0, 0)
        crcCalc.InitCustom(1, 8, 28, True, True, 0, 0)
        crcCalc.InitCustom(1, 8, 28, False, False, 255, 0)
        crcCalc.InitCustom(1, 8, 28, False, True, 255, 0)
        crcCalc.InitCustom(1, 8, 28, True, False, 255, 0)
        crcCalc.InitCustom(1, 8, 28, True, True, 255, 0)
        crcCalc.InitCustom(1, 8, 28, False, False, 0, 255)
        crcCalc.InitCustom(1, 8, 28, False, True, 0, 255)
        crcCalc.InitCustom(1, 8, 28, True, False, 0, 255)
        crcCalc.InitCustom(1, 8, 28, True, True, 0, 255)
        crcCalc.InitCustom(1, 8, 28, False, False, 255, 255)
        crcCalc.InitCustom(1, 8, 28, False, True, 255, 255)
        crcCalc.InitCustom(1, 8, 28, True, False, 255, 255)
        crcCalc.InitCustom(1, 8, 28, True, True, 255, 255)

        ' A new MemoryStream and BinaryReader over the same buffer start at position 0. Each
        ' configuration therefore sees all nine bytes, not whatever position an earlier read left
        ' behind.
        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC8:          0x{0:X8}", crcfn)

        crcCalc.InitCustom(1, 8, 7, True, True, 0, 0)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC8:          0x{0:X8}", crcfn)

        crcCalc.InitCustom(1, 8, 7, False, True, 0, 0)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC8:          0x{0:X8}", crcfn)

        crcCalc.InitCustom(1, 8, 7, True, False, 0, 0)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC8:          0x{0:X8}", crcfn)


        crcCalc.Init(CRCalgorithm.CRC32)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC32:          0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC16: 0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_reversed)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC16_reversed: 0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_ccitt)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC16_ccitt:      0x{0:X8}", crcfn)

        crcCalc.Init(CRCalgorithm.CRC16_ccitt_29B1)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("CRC16_ccitt_29B1:      0x{0:X8}", crcfn)


        crcCalc.InitCustom(1, 16, 32773, True, True, 0, 0)

        ms = New System.IO.MemoryStream(tmpBuffer)
        br = New System.IO.BinaryReader(ms)

        crcfn = crcCalc.GetStreamCrc(br)
        Console.WriteLine("Custom:      0x{0:X8}", crcfn)

        ' Init resets to CRC32 before the bytes are fed one by one. The loop variable is a Byte,
        ' and Asc returns 49 to 57, which fit in it. The crc member read afterwards can be set
        ' beside the CRC32 stream result above, since both cover the same nine bytes.
        crcCalc.Init(CRCalgorithm.CRC32)
        For i = Asc("1") To Asc("9")
            crcCalc.crcNext(i)
        Next
        Console.WriteLine("")
        Console.WriteLine("-------------------------------------")
        Console.WriteLine("Byte by byte, CRC32: 0x{0:X8}", crcCalc.crc)

        Console.WriteLine("")
    End Sub

End Module
