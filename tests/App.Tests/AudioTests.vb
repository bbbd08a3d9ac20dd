''' <summary>
''' Checks the audio side of publishing. Each test instance writes a fresh one-second WAV, and
''' SendWithAudio publishes story 1001 with it at a given format and bitrate. SendWithAudio then
''' returns where the upload should land in the shared FTP folder, and the facts open that file with
''' TagLib or NAudio. The last fact shows that a missing file is refused while the story still
''' publishes, with a null audio field.
''' </summary>
<Collection("Servers")>
Public Class AudioTests
    Inherits ServersTest

    Private ReadOnly _Wav As String

    Public Sub New(ByVal servers As Servers)
        MyBase.New(servers)
        ' Not in the temporary folder, where the endpoint writes the encoded file under the same name.
        _Wav = Path.Combine(servers.Root, "story-" & Guid.NewGuid.ToString("N") & ".wav")
        ' One second of a stereo tone at 44.1 kHz.
        Using writer As New NAudio.Wave.WaveFileWriter(_Wav, New NAudio.Wave.WaveFormat(44100, 16, 2))
            ' 44100 frames at 44100 Hz make exactly one second; the MP3 fact allows 0.95 to 1.2
            ' seconds around that length.
            For i As Integer = 0 To 44099
                ' Amplitude 0.5 keeps the 440 Hz sine within half of full scale.
                Dim sample As Single = CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 44100))
                ' The same sample is written twice, once for each channel of the stereo format, so
                ' both channels hold the same tone.
                writer.WriteSample(sample)
                writer.WriteSample(sample)
            Next
        End Using
    End Sub

    Private Function SendWithAudio(ByVal format As PSqAUDIOFILE2Lib.FormatTypeConstants, ByVal bitrate As Integer) As String
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        endpoint.AudioFormat = format
        endpoint.AudioBitRate = bitrate
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(1001))
        Assert.True(endpoint.AddAudio(_Wav))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.Send())
        Assert.Equal("Story published OK.", _Messages.Last)
        ' The expected name is the story ID, a hyphen and 1, ending in .mp3 only for the MP3
        ' format and .wav otherwise; for example, story 1001 sent as MP3 gives audio/1001-1.mp3.
        Return Path.Combine(_Servers.FtpFolder, "audio", "1001-1" & If(format = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3, ".mp3", ".wav"))
    End Function

    <Fact>
    Public Sub Send_encodes_the_audio_to_a_tagged_mp3_at_the_set_bitrate()
        Using mp3 As TagLib.File = TagLib.File.Create(SendWithAudio(PSqAUDIOFILE2Lib.FormatTypeConstants.MP3, 128))
            Assert.Equal(128, mp3.Properties.AudioBitrate)
            Assert.Equal(44100, mp3.Properties.AudioSampleRate)
            Assert.InRange(mp3.Properties.Duration.TotalSeconds, 0.95, 1.2)
            Assert.Equal("News story", mp3.Tag.Title)
            Assert.Equal("Newsroom", mp3.Tag.FirstPerformer)
            Assert.Equal("(c) Newsroom", mp3.Tag.Copyright)
            Assert.Equal("Story audio", mp3.Tag.Comment)
        End Using
    End Sub

    <Fact>
    Public Sub Send_encodes_the_audio_to_a_wav_of_the_same_length()
        ' For WAV a bitrate of 16 is passed, and the upload must keep the source's exact sample
        ' count and wave format.
        Using original As New NAudio.Wave.WaveFileReader(_Wav), sent As New NAudio.Wave.WaveFileReader(SendWithAudio(PSqAUDIOFILE2Lib.FormatTypeConstants.WAV, 16))
            Assert.Equal(original.SampleCount, sent.SampleCount)
            Assert.Equal(original.WaveFormat, sent.WaveFormat)
        End Using
    End Sub

    <Fact>
    Public Sub Missing_audio_file_is_refused_and_the_story_published_without_audio()
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        Dim before As String() = _Servers.PublishedStories()

        Assert.False(endpoint.AddAudio(_Wav & ".missing"))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(1001))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.Send())

        ' Except(before).Single requires exactly one new file in the published folder from this
        ' send, whatever earlier facts left there.
        Assert.Contains("""audio"":null", File.ReadAllText(_Servers.PublishedStories().Except(before).Single))
        Assert.DoesNotContain("Encoding audio", _Messages)
    End Sub
End Class
