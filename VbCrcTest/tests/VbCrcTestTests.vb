' Starts the built program as a user would, since it reads its file name from the process's
' command line; a run over a file takes about two minutes, as every read of CRC.crc waits 7 seconds.
Public Class VbCrcTestTests

    Private Shared Function Run(ParamArray args() As String) As String
        Dim start As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "VbCrcTest.dll"))
        For Each arg As String In args
            start.ArgumentList.Add(arg)
        Next
        Using proc As Process = Process.Start(start)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub PrintsChecksumsOfFileAndMemory()
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllText(fileName, "123456789")
        Dim output As String = Run(fileName)
        File.Delete(fileName)
        Dim lines() As String = output.Split(vbLf).Select(Function(line) line.TrimEnd()).ToArray()
        ' Once for the file and once for the nine bytes in memory.
        Assert.Equal(2, lines.Count(Function(line) line = "CRC32:          0xCBF43926"))
        Assert.Equal(2, lines.Count(Function(line) line = "CRC16_ccitt_29B1:      0x000029B1"))
        Assert.Equal(2, lines.Count(Function(line) line = "Custom:      0x0000BB3D"))
        Assert.Contains("CRC8:          0x000000F4", lines)
        Assert.Contains("Byte by byte, CRC32: 0xCBF43926", lines)
    End Sub

    <Fact>
    Public Sub SaysSoWithoutArguments()
        Assert.Equal("Sorry, no arguments", Run().Trim())
    End Sub

End Class
