''' <summary>
''' Tests the INIFile reader and writer against a temporary file unique to each instance. IniWith
''' writes the given text and opens the file by a backslash path, the facts read sections, strings
''' and typed values back, and Dispose deletes the file. The expectations fix trimming,
''' case-insensitive names, defaults for missing keys and the exact text a write leaves.
''' </summary>
Public Class IniTests
    Implements IDisposable

    Private ReadOnly _File As String = Path.Combine(Path.GetTempPath(), "initest-" & Guid.NewGuid.ToString("N") & ".ini")

    Private Function IniWith(ByVal text As String) As INIFile
        File.WriteAllText(_File, text)
        ' The program passes paths with backslashes, as frmMain builds them.
        Return New INIFile(Path.GetDirectoryName(_File) & "\" & Path.GetFileName(_File))
    End Function

    <Fact>
    Public Sub ReadSection_gives_the_entries_that_frmMain_splits_into_categories()
        Dim ini As INIFile = IniWith("[Other]" & vbCrLf & "x=1" & vbCrLf & "[cmsCategories]" & vbCrLf & " News = 1 " & vbCrLf & "a=b=c" & vbCrLf & "no separator" & vbCrLf & "[Next]" & vbCrLf & "y=2")

        ' Spaces around key and value are dropped, entries with several equals signs or none come
        ' back whole, and the section matches despite its different case.
        Assert.Equal({"News=1", "a=b=c", "no separator"}, ini.ReadSection("CMSCATEGORIES"))
        ' A missing section in an existing file yields only empty entries, whereas a missing file
        ' yields Nothing.
        Assert.All(ini.ReadSection("Missing"), Sub(entry) Assert.Equal("", entry))
        Assert.Null(New INIFile(_File & ".none").ReadSection("CMSCATEGORIES"))
    End Sub

    <Fact>
    Public Sub ReadString_gives_the_value_or_the_default()
        ' Bare LF line ends must parse like CRLF, and the value loses its trailing space.
        Dim ini As INIFile = IniWith("[RemoteLocations]" & vbLf & "WebURL = http://127.0.0.1/x " & vbLf)

        Assert.Equal("http://127.0.0.1/x", ini.ReadString("remotelocations", "weburl", ""))
        Assert.Equal("", ini.ReadString("RemoteLocations", "FTPUsername", ""))
        Assert.Equal("dflt", ini.ReadString("Missing", "WebURL", "dflt"))
    End Sub

    <Fact>
    Public Sub Written_values_read_back()
        Dim ini As INIFile = IniWith("[Audio]" & vbCrLf & "Format=WAV" & vbCrLf)

        Assert.True(ini.WriteString("Audio", "Format", "MP3"))
        Assert.True(ini.WriteInteger("Audio", "Bitrate", 128))
        Assert.True(ini.WriteBoolean("Flags", "Debug", True))

        Assert.Equal("MP3", ini.ReadString("Audio", "Format", ""))
        Assert.Equal(128, ini.ReadInteger("Audio", "Bitrate", 0))
        Assert.True(ini.ReadBoolean("Flags", "Debug", False))
        Assert.Equal(7, ini.ReadInteger("Flags", "Missing", 7))
        ' True is stored as -1, a new key goes at the end of its section, and an absent section is
        ' appended, all with CRLF line ends.
        Assert.Equal("[Audio]" & vbCrLf & "Format=MP3" & vbCrLf & "Bitrate=128" & vbCrLf & "[Flags]" & vbCrLf & "Debug=-1" & vbCrLf, File.ReadAllText(_File))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_File)
    End Sub
End Class
