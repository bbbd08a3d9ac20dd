Imports System.Runtime.InteropServices

Namespace PSqAUDIOFILE2Lib
''' <summary>
'''     Format types. DEFAULT is selected by file name extension (always RAW if PCM file, RAW if
'''     extension is not recognized)
''' </summary>
Public Enum FormatTypeConstants
    ''' <summary>
    ''' DEFAULT = 0
    ''' </summary>
    [DEFAULT] = 0
    ''' <summary>
    ''' WAV = 1
    ''' </summary>
    WAV = 1
    ''' <summary>
    ''' MP3 = 2
    ''' </summary>
    MP3 = 2
    ''' <summary>
    ''' VOX = 3
    ''' </summary>
    VOX = 3
    ''' <summary>
    ''' RAW = 4
    ''' </summary>
    RAW = 4
    ''' <summary>
    ''' G726 = 5
    ''' </summary>
    G726 = 5
    ''' <summary>
    ''' OGG = 6
    ''' </summary>
    OGG = 6
    ''' <summary>
    ''' G721 = 7
    ''' </summary>
    G721 = 7
    ''' <summary>
    ''' G723 = 8
    ''' </summary>
    G723 = 8
    ''' <summary>
    ''' AVI = 9
    ''' </summary>
    AVI = 9
    ''' <summary>
    ''' MPC = 10
    ''' </summary>
    MPC = 10
    ''' <summary>
    ''' MP2 = 12
    ''' </summary>
    MP2 = 12
    ''' <summary>
    ''' WMA = 11
    ''' </summary>
    WMA = 11
    ''' <summary>
    ''' G729 = 13
    ''' </summary>
    G729 = 13
End Enum

''' <summary>
'''     Predefined frequencies
''' </summary>
Public Enum FrequencyConstants
    ''' <summary>
    ''' 96KHz
    ''' </summary>
    FQ_96_KHZ = 96000
    ''' <summary>
    ''' 88.2KHz
    ''' </summary>
    FQ_88_KHZ = 88200
    ''' <summary>
    ''' 48KHz
    ''' </summary>
    FQ_48_KHZ = 48000
    ''' <summary>
    ''' 44.1KHz
    ''' </summary>
    FQ_44_KHZ = 44100
    ''' <summary>
    ''' 32KHz
    ''' </summary>
    FQ_32_KHZ = 32000
    ''' <summary>
    ''' 24KHz
    ''' </summary>
    FQ_24_KHZ = 24000
    ''' <summary>
    ''' 22.05KHz
    ''' </summary>
    FQ_22_KHZ = 22050
    ''' <summary>
    ''' 16KHz
    ''' </summary>
    FQ_16_KHZ = 16000
    ''' <summary>
    ''' 12KHz
    ''' </summary>
    FQ_12_KHZ = 12000
    ''' <summary>
    ''' 11.025KHz
    ''' </summary>
    FQ_11_KHZ = 11025
    ''' <summary>
    ''' 8KHz
    ''' </summary>
    FQ_8_KHZ = 8000
    ''' <summary>
    ''' 6KHz
    ''' </summary>
    FQ_6_KHZ = 6000
End Enum

''' <summary>
'''     Predefined channels numbers
''' </summary>
Public Enum ChannelsConstants
    ''' <summary>
    ''' One channel
    ''' </summary>
    MONO = 1
    ''' <summary>
    ''' Two channels
    ''' </summary>
    STEREO = 2
End Enum

''' <summary>
'''     Open modes of an audio file
''' </summary>
Public Enum FlagOpen
    ''' <summary>
    ''' Read only
    ''' </summary>
    READ = 1
    ''' <summary>
    ''' Read and write
    ''' </summary>
    READWRITE = 2
End Enum

''' <summary>
'''     Bits per sample
''' </summary>
Public Enum BitsPerSampleConstants
    ''' <summary>
    ''' 2 bits per sample (only ADPCM formats)
    ''' </summary>
    BPS_2_BIT = 2
    ''' <summary>
    ''' 3 bits per sample (only ADPCM formats)
    ''' </summary>
    BPS_3_BIT = 3
    ''' <summary>
    ''' 4 bits per sample (only ADPCM formats)
    ''' </summary>
    BPS_4_BIT = 4
    ''' <summary>
    ''' 5 bits per sample (only ADPCM formats)
    ''' </summary>
    BPS_5_BIT = 5
    ''' <summary>
    ''' 8 bits per sample
    ''' </summary>
    BPS_8_BIT = 8
    ''' <summary>
    ''' 16 bits per sample
    ''' </summary>
    BPS_16_BIT = 16
    ''' <summary>
    ''' 24 bits per sample
    ''' </summary>
    BPS_24_BIT = 24
    ''' <summary>
    ''' 32 bits per sample
    ''' </summary>
    BPS_32_BIT = 32
End Enum

''' <summary>
'''     Predefined bitrates (KiloBit / seconds)
''' </summary>
Public Enum BitrateConstants
    ''' <summary>
    ''' 350Kbps
    ''' </summary>
    BR_350_KBPS = 350
    ''' <summary>
    ''' 320Kbps
    ''' </summary>
    BR_320_KBPS = 320
    ''' <summary>
    ''' 256Kbps
    ''' </summary>
    BR_256_KBPS = 256
    ''' <summary>
    ''' 224Kbps
    ''' </summary>
    BR_224_KBPS = 224
    ''' <summary>
    ''' 192Kbps
    ''' </summary>
    BR_192_KBPS = 192
    ''' <summary>
    ''' 160Kbps
    ''' </summary>
    BR_160_KBPS = 160
    ''' <summary>
    ''' 128Kbps
    ''' </summary>
    BR_128_KBPS = 128
    ''' <summary>
    ''' 112Kbps
    ''' </summary>
    BR_112_KBPS = 112
    ''' <summary>
    ''' 96Kbps
    ''' </summary>
    BR_96_KBPS = 96
    ''' <summary>
    ''' 80Kbps
    ''' </summary>
    BR_80_KBPS = 80
    ''' <summary>
    ''' 64Kbps
    ''' </summary>
    BR_64_KBPS = 64
    ''' <summary>
    ''' 56Kbps
    ''' </summary>
    BR_56_KBPS = 56
    ''' <summary>
    ''' 48Kbps
    ''' </summary>
    BR_48_KBPS = 48
    ''' <summary>
    ''' 40Kbps
    ''' </summary>
    BR_40_KBPS = 40
    ''' <summary>
    ''' 32Kbps
    ''' </summary>
    BR_32_KBPS = 32
    ''' <summary>
    ''' 24Kbps
    ''' </summary>
    BR_24_KBPS = 24
    ''' <summary>
    ''' 16Kbps
    ''' </summary>
    BR_16_KBPS = 16
    ''' <summary>
    ''' 8Kbps
    ''' </summary>
    BR_8_KBPS = 8
    ''' <summary>
    ''' Unknown
    ''' </summary>
    BR_NONE = 0
End Enum

''' <summary>
'''     IAudioFile2 Interface
''' </summary>
<ComImport()> _
<Guid("10C3B443-BD6E-4340-8C16-8A2CECA5D83A")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IAudioFile2
    ''' <summary>
    ''' Open a file
    ''' </summary>
    ''' <param name="fileName">String containing the file name</param>
    ''' <param name="FormatType">Format of the audio file (user should use constants defined above). If DEFAULT is chosen, file format is obtained by file extension. If PCM file, default format is RAW.</param>
    ''' <param name="FlagOpen">Can be READ (default) or READWRITE (even if READWRITE is supported by all audio formats, for some of them it is meaningless)</param>
    <DispId(1)> _
    Sub OpenFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal fileName As String, <[In]()> Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT, <[In]()> Optional ByVal FlagOpen As FlagOpen = PSqAUDIOFILE2Lib.FlagOpen.READ)

    ''' <summary>
    ''' Close an opened file
    ''' </summary>
    <DispId(2)> _
    Sub CloseFile()

    ''' <summary>
    ''' Create a file in the selected audio format
    ''' </summary>
    ''' <param name="fileName">String containing the file name</param>
    ''' <param name="FormatType">Format of the audio file (user should use constants defined above). If DEFAULT is chosen, file format is obtained by file extension. If PCM file, default format is RAW.</param>
    <DispId(3)> _
    Sub CreateFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal fileName As String, <[In]()> Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT)

    ''' <summary>
    ''' Write to an opened file
    ''' </summary>
    ''' <param name="PCMArray">Array containing bidimensional (Stereo files) or monodimensional array (Mono Files) of 16 bits integer samples</param>
    <DispId(4)> _
    Sub WriteFile(<[In]()> ByRef PCMArray As Array)

    ''' <summary>
    ''' Read from an opened file. Decoded samples are 16 bits integer samples, resampled if required (see SetFormatPCM)
    ''' </summary>
    ''' <param name="nSamples">Number of samples to read (integer)</param>
    ''' <returns>Array containing samples extracted from the file. It is bi-dimensional (Stereo files) or monodimensional array (Mono Files) of 16 bits integer samples</returns>
    <DispId(5)> _
    Function ReadFile(<[In]()> ByVal nSamples As Integer) As Array

    ''' <summary>
    ''' Before writing, user has to set format. This is a kind of generic method (most common formats only), many specialized methods available
    ''' </summary>
    ''' <param name="Frequency">Frequency (use a predefined constant. User can also insert a number, but it must adhere to the specifications of the chosen encoder). Default is 44100Hz.</param>
    ''' <param name="nChannels">Number of channels (Mono or Stereo). Default is Stereo</param>
    <DispId(9)> _
    Sub SetFormatArray(<[In]()> Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_44_KHZ, <[In]()> Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.STEREO)

    ''' <summary>
    ''' Before writing to a file, user has to set PCM output format for file encoding
    ''' </summary>
    ''' <param name="Frequency">Frequency (use a predefined constant. User can also insert a number, but it must adhere to the specifications of the chosen encoder). Default is 8000Hz.</param>
    ''' <param name="nChannels">Number of channels (Mono or Stereo). Default is Mono</param>
    ''' <param name="BitsPerSample">Bits per sample (use a predefined constant. User can also insert a number, but it must adhere to the specifications of the chosen encoder). Default is 16 bits.</param>
    <DispId(22)> _
    Sub SetFormatPCM(<[In]()> Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, <[In]()> Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.MONO, <[In]()> Optional ByVal BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT)
    ''' <summary>
    ''' This interface is called through IDispatch, so each member is reached by its DispId, which
    ''' must match the component's own; the component's members that are not declared here shift
    ''' nothing. The settings object is passed as a COM interface pointer, so it must implement
    ''' AudioFile2LameEnc as the component expects.
    ''' </summary>
    <DispId(32)> _
    Sub SetFormatMP3Ex(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal LameFormat As AudioFile2LameEnc)
    ''' <summary>
    ''' The setter docs allow frequencies outside the predefined list. This property can therefore
    ''' hold a value with no named constant, such as 37800, and code must not assume it matches one
    ''' of the members.
    ''' </summary>
    <DispId(51)> _
    ReadOnly Property Frequency() As FrequencyConstants
    ''' <summary>
    ''' The enum only names 1 and 2. A component value outside those would still arrive unchanged as
    ''' a ChannelsConstants value.
    ''' </summary>
    <DispId(53)> _
    ReadOnly Property nChannels() As ChannelsConstants
    ''' <summary>
    ''' As with Frequency, the result may be a number with no named constant. The 2- to 5-bit values
    ''' apply only to ADPCM formats.
    ''' </summary>
    <DispId(55)> _
    ReadOnly Property BitsPerSample() As BitsPerSampleConstants
End Interface
End Namespace
