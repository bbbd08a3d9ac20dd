' Stand-in for the COM audio component's AudioFile2LameEnc class (PSqAUDIOFILE2Lib): the MP3
' settings that AudioFile2.SetFormatMP3Ex hands on to the LAME encoder.
Namespace PSqAUDIOFILE2Lib
Public Class AudioFile2LameEnc
    Public Property Bitrate() As BitrateConstants = BitrateConstants.BR_128_KBPS
    Public Property Channels() As ChannelsConstants = ChannelsConstants.STEREO
    Public Property Frequency() As FrequencyConstants = FrequencyConstants.FQ_44_KHZ
End Class
End Namespace
