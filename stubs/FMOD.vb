' Stand-in for the FMOD Ex sound library (its native library and its .NET wrapper), which no
' package registry serves. It holds only the members that src/FMOD_Ex.vb uses, opens and reads
' WAV files through NAudio.Core's WaveFileReader, and plays nothing.
Namespace FMOD

    Public Enum RESULT
        OK
        ERR_FILE_EOF
        ERR_FILE_NOTFOUND
        ERR_FORMAT
    End Enum

    Public Enum INITFLAG
        NORMAL
    End Enum

    <Flags>
    Public Enum MODE
        CREATESTREAM = 1
        OPENONLY = 2
        ACCURATETIME = 4
    End Enum

    Public Enum SOUND_TYPE
        WAV
    End Enum

    Public Enum SOUND_FORMAT
        NONE
        PCM8
        PCM16
        PCM24
        PCM32
        PCMFLOAT
    End Enum

    Public Enum TIMEUNIT
        PCM
    End Enum

    Public Delegate Function SOUND_PCMREADCALLBACK(soundraw As IntPtr, data As IntPtr, datalen As UInteger) As RESULT

    Public Class Channel
    End Class

    Public Class Factory
        Public Shared Function System_Create(ByRef system As System) As RESULT
            system = New System
            Return RESULT.OK
        End Function
    End Class

    ' With no device to open, the system only creates sounds.
    Public Class System
        Public Function init(maxchannels As Integer, flags As INITFLAG, extradriverdata As IntPtr) As RESULT
            Return RESULT.OK
        End Function

        ''' <summary>
        ''' The mode flags are ignored, so every sound opens for reading through WaveFileReader. Any
        ''' failure other than a missing file becomes ERR_FORMAT, whereas FMOD decodes many formats
        ''' and reports finer result codes.
        ''' </summary>
        Public Function createSound(name As String, mode As MODE, ByRef sound As Sound) As RESULT
            Try
                sound = New Sound With {.Reader = New NAudio.Wave.WaveFileReader(name)}
                Return RESULT.OK
            Catch ex As Global.System.IO.FileNotFoundException
                Return RESULT.ERR_FILE_NOTFOUND
            Catch ex As Exception
                Return RESULT.ERR_FORMAT
            End Try
        End Function

        Public Function close() As RESULT
            Return RESULT.OK
        End Function

        Public Function release() As RESULT
            Return RESULT.OK
        End Function
    End Class

    Public Class Sound
        Friend Reader As NAudio.Wave.WaveFileReader

        Public Function getFormat(ByRef type As SOUND_TYPE, ByRef format As SOUND_FORMAT, ByRef channels As Integer, ByRef bits As Integer) As RESULT
            Dim wave = Reader.WaveFormat
            type = SOUND_TYPE.WAV
            channels = wave.Channels
            bits = wave.BitsPerSample
            If wave.Encoding = NAudio.Wave.WaveFormatEncoding.IeeeFloat Then
                format = SOUND_FORMAT.PCMFLOAT
            Else
                Select Case bits
                    Case 8 : format = SOUND_FORMAT.PCM8
                    Case 16 : format = SOUND_FORMAT.PCM16
                    Case 24 : format = SOUND_FORMAT.PCM24
                    Case 32 : format = SOUND_FORMAT.PCM32
                    Case Else : format = SOUND_FORMAT.NONE
                End Select
            End If
            Return RESULT.OK
        End Function

        ''' <summary>
        ''' The lengthtype argument is ignored. The length is always in sample frames (data bytes
        ''' divided by block align), which is what FMOD gives for TIMEUNIT.PCM.
        ''' </summary>
        Public Function getLength(ByRef length As UInteger, lengthtype As TIMEUNIT) As RESULT
            length = Reader.Length \ Reader.BlockAlign
            Return RESULT.OK
        End Function

        Public Function seekData(pcm As UInteger) As RESULT
            Reader.Position = CLng(pcm) * Reader.BlockAlign
            Return RESULT.OK
        End Function

        ' Copies up to length bytes of sample data to buffer; ERR_FILE_EOF when fewer were there.
        Public Function readData(buffer As IntPtr, length As UInteger, ByRef read As UInteger) As RESULT
            Dim data(CInt(length) - 1) As Byte
            read = Reader.Read(data, 0, length)
            Global.System.Runtime.InteropServices.Marshal.Copy(data, 0, buffer, read)
            Return If(read < length, RESULT.ERR_FILE_EOF, RESULT.OK)
        End Function

        Public Function release() As RESULT
            Reader.Dispose()
            Return RESULT.OK
        End Function
    End Class

End Namespace
