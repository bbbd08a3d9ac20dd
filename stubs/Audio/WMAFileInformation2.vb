' Stand-in for the COM audio component's WMAFileInformation2 class (PSqWMAFILE2Lib): writes the
' tags into an audio file through TagLibSharp.
Namespace PSqWMAFILE2Lib
Public Class WMAFileInformation2
    Public Property infoTitle() As String = ""
    Public Property infoArtist() As String = ""
    Public Property infoCopyright() As String = ""
    Public Property infoComments() As String = ""

    Public Sub SetAudioInformation(ByVal fileName As String)
        Using file As TagLib.File = TagLib.File.Create(fileName)
            file.Tag.Title = infoTitle
            file.Tag.Performers = New String() {infoArtist}
            file.Tag.Copyright = infoCopyright
            file.Tag.Comment = infoComments
            file.Save()
        End Using
    End Sub
End Class
End Namespace
