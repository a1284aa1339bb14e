' Runs the built program in a temporary folder on WAV files that each test writes there.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so each test gets its
    ''' own empty folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ' With gcStress, the runtime collects garbage at every allocation, moving any buffer not pinned.
    Private Function Run(Optional gcStress As Boolean = False) As String
        ' The program is started from the test output directory and runs with Folder as its
        ' working directory, where it finds sample.wav.
        Dim start As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "FMODEx.dll")) With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        If gcStress Then start.Environment("DOTNET_GCStress") = "1"
        Using program = Process.Start(start)
            Dim output = program.StandardOutput.ReadToEnd()
            ' Reading all output before waiting keeps a full output pipe from blocking the child
            ' process.
            program.WaitForExit()
            ' Line endings are normalised so the expected strings can use vbLf on every platform.
            Return output.Replace(vbCrLf, vbLf)
        End Using
    End Function

    Private Sub WriteWav(format As WaveFormat, data As Byte())
        Using writer As New WaveFileWriter(Path.Combine(Folder, "sample.wav"), format)
            writer.Write(data, 0, data.Length)
        End Using
    End Sub

    Private Shared Function Pcm16(samples As Short()) As Byte()
        Dim data(samples.Length * 2 - 1) As Byte
        ' BlockCopy keeps the machine's byte order, which matches WAV's little-endian samples on
        ' little-endian hosts.
        Buffer.BlockCopy(samples, 0, data, 0, data.Length)
        Return data
    End Function

    Private Function ReadFile(name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(Folder, name))
    End Function

    Private Shared Function FormatLines(format As String, channels As Integer, bits As Integer) As String
        Return $"Type:{vbTab}{vbTab}WAV{vbLf}Format:{vbTab}{vbTab}{format}{vbLf}Channels:{vbTab}{channels}{vbLf}Bits/sample:{vbTab}{bits}{vbLf}"
    End Function

    <Fact>
    Public Sub SplitsStereoSoundIntoOneRawFilePerChannel()
        ' The samples are interleaved, so the left channel gets the even positions and the right
        ' channel gets the odd ones.
        WriteWav(New WaveFormat(8000, 16, 2), Pcm16({0, -1, 1000, 2, -32768, 300, 32767, -4000}))

        ' The output must be identical when the runtime collects and moves memory at every
        ' allocation.
        For Each gcStress In {False, True}
            Assert.Equal(FormatLines("PCM16", 2, 16), Run(gcStress))
            Assert.Equal(Pcm16({0, 1000, -32768, 32767}), ReadFile("channel_00.raw"))
            Assert.Equal(Pcm16({-1, 2, 300, -4000}), ReadFile("channel_01.raw"))
        Next
    End Sub

    <Fact>
    Public Sub MissingForeignAndEightBitSoundsWriteNoFiles()
        Assert.Equal("Couldn't load sound: ERR_FILE_NOTFOUND" & vbLf, Run())
        File.WriteAllText(Path.Combine(Folder, "sample.wav"), "no RIFF header here")
        Assert.Equal("Couldn't load sound: ERR_FORMAT" & vbLf, Run())
        ' These three 8-bit mono samples load and have their format printed, but the program
        ' rejects them before writing anything.
        WriteWav(New WaveFormat(8000, 8, 1), {128, 0, 255})
        Assert.Equal(FormatLines("PCM8", 1, 8) & "16-bit samples supported only." & vbLf, Run())

        ' Only the input remains, so none of the three runs created a channel file.
        Assert.Equal({Path.Combine(Folder, "sample.wav")}, Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub DataCutShortReportsBytesReadOfBytesAsked()
        ' 200 zero bytes are 50 frames of two 16-bit channels. Cutting 160 bytes off the end of
        ' the file leaves 40 data bytes while the header still declares 200, so the program asks
        ' for 200 and gets 40.
        WriteWav(New WaveFormat(8000, 16, 2), New Byte(199) {})
        Using wav = File.OpenWrite(Path.Combine(Folder, "sample.wav"))
            wav.SetLength(wav.Length - 160)
        End Using

        Assert.Equal(FormatLines("PCM16", 2, 16) & "Couldn't read the sound: ERR_FILE_EOF (40/200 read)" & vbLf, Run())
        Assert.False(File.Exists(Path.Combine(Folder, "channel_00.raw")))
    End Sub

    <Fact>
    Public Sub RerunWithShorterElevenChannelSoundLeavesNoStaleBytes()
        ' This first run leaves 20-byte files channel_00.raw and channel_01.raw, which the second
        ' run must replace with 4-byte ones.
        WriteWav(New WaveFormat(8000, 16, 2), New Byte(39) {})
        Run()
        ' Two frames of eleven channels: sample i belongs to channel i Mod 11.
        WriteWav(New WaveFormat(8000, 16, 11), Pcm16(Enumerable.Range(0, 22).Select(Function(i) CShort(i)).ToArray()))
        Run()

        Assert.Equal(Pcm16({0, 11}), ReadFile("channel_00.raw"))
        Assert.Equal(Pcm16({1, 12}), ReadFile("channel_01.raw"))
        ' Channel 10 is named in hex, and comparing the whole files shows the older, longer
        ' contents were truncated.
        Assert.Equal(Pcm16({10, 21}), ReadFile("channel_0A.raw"))
    End Sub
End Class
