' Stand-in for the COM audio component's AudioFile2 class (PSqAUDIOFILE2Lib), which cannot be had
' here. It reads PCM WAV files through NAudio.Core and writes WAV through NAudio.Core or MP3
' through the LAME encoder (libmp3lame.so.0).
Namespace PSqAUDIOFILE2Lib
Public Class AudioFile2
    Implements IAudioFile2

    Private _Reader As NAudio.Wave.WaveFileReader
    Private _Samples As NAudio.Wave.ISampleProvider
    Private _WavWriter As NAudio.Wave.WaveFileWriter
    Private _Mp3Stream As System.IO.FileStream
    Private _Lame As IntPtr = IntPtr.Zero
    Private _LameFormat As AudioFile2LameEnc
    Private _Frequency As Integer = 8000
    Private _Channels As Integer = 1
    Private _BitsPerSample As Integer = 16
    Private _ArrayFrequency As Integer = 44100
    Private _ArrayChannels As Integer = 2

    Private Declare Function lame_init Lib "libmp3lame.so.0" () As IntPtr
    Private Declare Function lame_set_in_samplerate Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function lame_set_out_samplerate Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function lame_set_num_channels Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function lame_set_brate Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function lame_set_bWriteVbrTag Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function lame_init_params Lib "libmp3lame.so.0" (ByVal gfp As IntPtr) As Integer
    Private Declare Function lame_encode_buffer Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal left() As Short, ByVal right() As Short, ByVal samples As Integer, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
    Private Declare Function lame_encode_buffer_interleaved Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal pcm() As Short, ByVal samples As Integer, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
    Private Declare Function lame_encode_flush Lib "libmp3lame.so.0" (ByVal gfp As IntPtr, ByVal mp3buf() As Byte, ByVal size As Integer) As Integer
    Private Declare Function lame_close Lib "libmp3lame.so.0" (ByVal gfp As IntPtr) As Integer

    Public Sub OpenFile(ByVal fileName As String, Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT, Optional ByVal FlagOpen As FlagOpen = FlagOpen.READ) Implements IAudioFile2.OpenFile
        _Reader = New NAudio.Wave.WaveFileReader(fileName)
        _Samples = NAudio.Wave.WaveExtensionMethods.ToSampleProvider(_Reader)
    End Sub

    Public ReadOnly Property Frequency() As FrequencyConstants Implements IAudioFile2.Frequency
        Get
            Return _Reader.WaveFormat.SampleRate
        End Get
    End Property

    Public ReadOnly Property nChannels() As ChannelsConstants Implements IAudioFile2.nChannels
        Get
            Return _Reader.WaveFormat.Channels
        End Get
    End Property

    Public ReadOnly Property BitsPerSample() As BitsPerSampleConstants Implements IAudioFile2.BitsPerSample
        Get
            Return _Reader.WaveFormat.BitsPerSample
        End Get
    End Property

    ''' <summary>
    ''' Up to nSamples frames as 16-bit samples: (frame) for mono, (frame, channel) otherwise. An
    ''' empty array at the end of the file.
    ''' </summary>
    Public Function ReadFile(ByVal nSamples As Integer) As Array Implements IAudioFile2.ReadFile
        Dim channels As Integer = _Reader.WaveFormat.Channels
        Dim buffer(nSamples * channels - 1) As Single
        Dim frames As Integer = _Samples.Read(buffer, 0, buffer.Length) \ channels
        Dim result As Array
        If channels = 1 Then
            result = Array.CreateInstance(GetType(Short), frames)
        Else
            result = Array.CreateInstance(GetType(Short), frames, channels)
        End If
        For i As Integer = 0 To frames - 1
            For c As Integer = 0 To channels - 1
                Dim value As Short = CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(buffer(i * channels + c) * 32768.0))))
                If channels = 1 Then result.SetValue(value, i) Else result.SetValue(value, i, c)
            Next
        Next
        Return result
    End Function

    Public Sub SetFormatPCM(Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.MONO, Optional ByVal BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT) Implements IAudioFile2.SetFormatPCM
        _Frequency = Frequency
        _Channels = nChannels
        _BitsPerSample = BitsPerSample
    End Sub

    Public Sub SetFormatMP3Ex(ByVal LameFormat As AudioFile2LameEnc) Implements IAudioFile2.SetFormatMP3Ex
        _LameFormat = LameFormat
        _Frequency = LameFormat.Frequency
        _Channels = LameFormat.Channels
    End Sub

    Public Sub SetFormatArray(Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_44_KHZ, Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.STEREO) Implements IAudioFile2.SetFormatArray
        _ArrayFrequency = Frequency
        _ArrayChannels = nChannels
    End Sub

    Public Sub CreateFile(ByVal fileName As String, Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT) Implements IAudioFile2.CreateFile
        If FormatType = FormatTypeConstants.DEFAULT Then
            FormatType = If(fileName.ToLower.EndsWith(".mp3"), FormatTypeConstants.MP3, FormatTypeConstants.WAV)
        End If
        Select Case FormatType
            Case FormatTypeConstants.WAV
                If _BitsPerSample <> 16 Then Throw New NotSupportedException("Only 16-bit PCM output is supported, not " & _BitsPerSample & " bits.")
                _WavWriter = New NAudio.Wave.WaveFileWriter(fileName, New NAudio.Wave.WaveFormat(_Frequency, 16, _Channels))
            Case FormatTypeConstants.MP3
                _Lame = lame_init()
                lame_set_in_samplerate(_Lame, _ArrayFrequency)
                lame_set_num_channels(_Lame, _ArrayChannels)
                lame_set_out_samplerate(_Lame, _Frequency)
                lame_set_brate(_Lame, _LameFormat.Bitrate)
                lame_set_bWriteVbrTag(_Lame, 0)
                If lame_init_params(_Lame) < 0 Then
                    lame_close(_Lame)
                    _Lame = IntPtr.Zero
                    Throw New ArgumentException("The MP3 encoder refused the format.")
                End If
                _Mp3Stream = New System.IO.FileStream(fileName, System.IO.FileMode.Create)
            Case Else
                Throw New NotSupportedException("Format " & FormatType.ToString & " is not supported.")
        End Select
    End Sub

    Public Sub WriteFile(ByRef PCMArray As Array) Implements IAudioFile2.WriteFile
        Dim pcm(PCMArray.Length - 1) As Short
        Buffer.BlockCopy(PCMArray, 0, pcm, 0, pcm.Length * 2)
        If _WavWriter IsNot Nothing Then
            _WavWriter.WriteSamples(pcm, 0, pcm.Length)
        ElseIf _Mp3Stream IsNot Nothing Then
            Dim frames As Integer = pcm.Length \ _ArrayChannels
            Dim mp3(frames * 5 \ 4 + 7200) As Byte
            Dim count As Integer
            If _ArrayChannels = 1 Then
                count = lame_encode_buffer(_Lame, pcm, pcm, frames, mp3, mp3.Length)
            Else
                count = lame_encode_buffer_interleaved(_Lame, pcm, frames, mp3, mp3.Length)
            End If
            If count < 0 Then Throw New System.IO.IOException("MP3 encoding failed (" & count & ").")
            _Mp3Stream.Write(mp3, 0, count)
        End If
    End Sub

    Public Sub CloseFile() Implements IAudioFile2.CloseFile
        If _Reader IsNot Nothing Then _Reader.Dispose()
        _Reader = Nothing
        If _WavWriter IsNot Nothing Then _WavWriter.Dispose()
        _WavWriter = Nothing
        If _Mp3Stream IsNot Nothing Then
            Dim mp3(7199) As Byte
            _Mp3Stream.Write(mp3, 0, Math.Max(0, lame_encode_flush(_Lame, mp3, mp3.Length)))
            _Mp3Stream.Dispose()
            _Mp3Stream = Nothing
        End If
        If _Lame <> IntPtr.Zero Then lame_close(_Lame)
        _Lame = IntPtr.Zero
    End Sub

End Class
End Namespace
