using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Starts the built program as a user would; a run over a file takes about 8 minutes, since every
// read of CRC.crc waits 7 seconds.
public class CSharpCrcTestTests
{
    static string Run(params string[] args)
    {
        ProcessStartInfo start = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true };
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "CSharpCrcTest.dll"));
        foreach (string arg in args)
            start.ArgumentList.Add(arg);
        using Process process = Process.Start(start);
        string output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        return output;
    }

    [Fact]
    public void PrintsChecksumsOfFileAndMemory()
    {
        string fileName = Path.GetTempFileName();
        File.WriteAllText(fileName, "123456789");
        string output = Run(fileName);
        File.Delete(fileName);
        // Once for the file and once for the nine bytes in memory.
        Assert.Equal(2, output.Split("Algorithm: CRC32, value: 0xCBF43926").Length - 1);
        Assert.Contains("Byte by byte, CRC32: 0xCBF43926", output);
        Assert.Contains("variant: 2, rIn: 0, rOut: 0, XOM: 1, IV: 1, CRC: 0x0000906E", output);
        Assert.Equal(32, output.Split("variant: ").Length - 1);
    }

    [Fact]
    public void SaysSoWithoutArguments()
    {
        Assert.Equal("Sorry, no arguments", Run().Trim());
    }
}
