Module FMOD_Ex

    Private Enum DemoMode
        Sine
        WhiteNoise
    End Enum

    Dim FmodSystem As FMOD.System = Nothing
    Dim PcmReadCallback As FMOD.SOUND_PCMREADCALLBACK = AddressOf PcmReadCallbackFunction

    Dim LoadedSound As New FMOD.Sound
    Dim PlayingChannel As New FMOD.Channel

    Dim CurrentDemoMode As DemoMode = DemoMode.Sine

    Dim WhiteNoiseSource As Random = New Random

    Dim SinePhaseL As Double = 0
    Dim SinePhaseR As Double = 0

    Sub Main()

        Dim result As FMOD.RESULT

        Try
            result = FMOD.Factory.System_Create(FmodSystem)
            If result <> FMOD.RESULT.OK Then Console.WriteLine("Error starting FMOD: {0}", result) : Return
        Catch ex As Exception
            Console.WriteLine("Could not start FMOD: {0}", ex.Message)
            Return
        End Try

        ' Initialize the system
        result = FmodSystem.init(32, FMOD.INITFLAG.NORMAL, IntPtr.Zero)
        If result <> FMOD.RESULT.OK Then
            Console.WriteLine("Could not initialise system: {0}", result)
        Else
            ' OPENONLY opens the file without decoding it, so readData can pull the samples
            ' itself. ACCURATETIME makes getLength report an exact PCM length.
            result = FmodSystem.createSound("sample.wav", FMOD.MODE.CREATESTREAM Or FMOD.MODE.OPENONLY Or FMOD.MODE.ACCURATETIME, LoadedSound)
            If result <> FMOD.RESULT.OK Then
                Console.WriteLine("Couldn't load sound: {0}", result)
            Else
                Dim soundType As FMOD.SOUND_TYPE
                Dim soundFormat As FMOD.SOUND_FORMAT
                Dim numchannels, bits As Integer
                result = LoadedSound.getFormat(soundType, soundFormat, numchannels, bits)
                If result <> FMOD.RESULT.OK Then
                    Console.WriteLine("Couldn't get sound format: {0}", result)
                Else
                    Console.WriteLine("Type:" & vbTab & vbTab & "{0}" & vbCrLf & "Format:" & vbTab & vbTab & "{1}" & vbCrLf & "Channels:" & vbTab & "{2}" & vbCrLf & "Bits/sample:" & vbTab & "{3}", soundType, soundFormat, numchannels, bits)

                    ' Everything below treats each sample as a 2-byte Short, both in the buffer
                    ' type and in the byte count passed to readData, so other bit depths are
                    ' rejected here.
                    If bits <> 16 Then
                        Console.WriteLine("16-bit samples supported only.")
                    Else
                        Dim length As UInt32
                        result = LoadedSound.getLength(length, FMOD.TIMEUNIT.PCM)
                        If result <> FMOD.RESULT.OK Then
                            Console.WriteLine("Couldn't get sound length: {0}", result)
                        Else
                            ' Calculate memory required to store the samples
                            Dim bytelength As UInt32 = length * 2 * numchannels
                            ' For example, 44100 frames in stereo give 88200 Shorts and 176400
                            ' bytes.
                            Dim samples As Integer = length * numchannels

                            ' Reset to start of data
                            result = LoadedSound.seekData(0)
                            If result <> FMOD.RESULT.OK Then
                                Console.WriteLine("Couldn't seek to the start of the sound: {0}", result)
                            Else
                                ' Allocate temporary buffer
                                ' 16 bit sound data is stored as 2 byte shorts so allocate
                                ' byte length / 2
                                Dim buffer(samples - 1) As Short

                                Dim bytesread As UInt32
                                ' On failure, bytesread is printed with the error to show how much
                                ' of the data arrived. The buffer is pinned so that a garbage
                                ' collection can't move it while readData writes to its address.
                                Dim bufferHandle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)
                                result = LoadedSound.readData(Runtime.InteropServices.Marshal.UnsafeAddrOfPinnedArrayElement(buffer, 0), bytelength, bytesread)
                                bufferHandle.Free()
                                If result <> FMOD.RESULT.OK Then
                                    Console.WriteLine("Couldn't read the sound: {0} ({1}/{2} read)", result, bytesread, bytelength)
                                Else
                                    ' We'll store the data in a multi-dimensional array
                                    ' the first dimension is the channel, the second the
                                    ' sample
                                    Dim sampledata(numchannels - 1, length - 1) As Short
                                    ' The flat buffer is interleaved frame by frame (L0 R0 L1 R1
                                    ' ...), so one running index walks it while i picks the frame
                                    ' and j the channel.
                                    Dim sampleix As Integer = 0

                                    For i As Integer = 0 To length - 1
                                        For j As Integer = 0 To numchannels - 1
                                            ' We store the sample for each channel
                                            ' Samples are interleaved in the flat array
                                            sampledata(j, i) = buffer(sampleix)
                                            sampleix += 1
                                        Next
                                    Next

                                    ' Now we can write the raw sample for each channel to
                                    ' a separate file
                                    For i As Integer = 0 To numchannels - 1
                                        Try
                                            ' X2 gives two uppercase hex digits, so channel 10
                                            ' goes to channel_0A.raw.
                                            Dim filename As String = String.Format("channel_{0:X2}.raw", i)
                                            ' OpenOrCreate does not truncate, so a longer file
                                            ' left from an earlier run would keep its trailing
                                            ' bytes after the new samples; deleting first makes
                                            ' the file hold only this run's data.
                                            If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)

                                            Using writer As New System.IO.BinaryWriter(New System.IO.FileStream(filename, System.IO.FileMode.OpenOrCreate))
                                                For j As Integer = 0 To length - 1
                                                    ' BinaryWriter writes each Short as two
                                                    ' little-endian bytes, so each file is headerless
                                                    ' 16-bit PCM for one channel.
                                                    writer.Write(sampledata(i, j))
                                                Next
                                            End Using
                                        Catch ex As Exception
                                            Console.WriteLine("Couldn't output raw file: {0}", ex.Message)
                                        End Try
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

                ' The sound is released only on paths where createSound succeeded.
                LoadedSound.release()
            End If
        End If

        ' The system is closed before it is released.
        FmodSystem.close()
        FmodSystem.release()

    End Sub

    ' This is a reentrant function, for streaming data directly into the decode buffer
    Private Function PcmReadCallbackFunction(ByVal SoundRaw As IntPtr, ByVal Data As IntPtr, ByVal DataLen As UInteger) As FMOD.RESULT
        ' Buffer is in bytes, but we are streaming in int16's
        Dim DataBuffer(DataLen / 2 - 1) As Int16

        For Count As Integer = 0 To DataBuffer.Length - 1
            Select Case CurrentDemoMode
                Case DemoMode.Sine
                    ' All sorts of fun can be had by messing around with the 
                    ' formula here, and how the two channels relate to each 
                    ' other (experiment: try piping the left channel into 
                    ' the right, for example)
                    If (Count And 1) = 0 Then
                        DataBuffer(Count) = 30000 * Math.Sin(SinePhaseL)
                        SinePhaseL += 0.03
                    Else
                        DataBuffer(Count) = 30000 * Math.Sin(SinePhaseR)
                        SinePhaseR += 0.06
                    End If
                Case DemoMode.WhiteNoise
                    DataBuffer(Count) = WhiteNoiseSource.Next(UShort.MaxValue) - Short.MaxValue
            End Select
        Next

        Runtime.InteropServices.Marshal.Copy(DataBuffer, 0, Data, DataBuffer.Length)
        Return FMOD.RESULT.OK
    End Function

End Module
