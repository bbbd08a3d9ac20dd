''' <summary>
''' Starts the servers that the tests share on free ports of 127.0.0.1: the NewsServer stand-in
''' (SQL Server and web endpoint) and a real FTP server (pyftpdlib), with their data and a copy of
''' the sample profile, set to their ports, in a temporary folder.
''' </summary>
Public Class Servers
    Implements IDisposable

    ''' <summary>
    ''' Passed to the web server on its command line and set on every endpoint NewEndpoint builds; a
    ''' fact overrides it to get a refusal.
    ''' </summary>
    Public Const HttpPassword As String = "web-secret"
    Public Const FtpUser As String = "newsroom"
    Public Const FtpPassword As String = "ftp-secret"

    ''' <summary>
    ''' Found once per test run by walking up from the test binaries.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    ''' <summary>
    ''' Every folder below sits under one unique temporary root, so Dispose can remove them all at
    ''' once.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "apptests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly DataFolder As String = Path.Combine(Root, "data")
    Public ReadOnly FtpFolder As String = Path.Combine(Root, "ftp")
    Public ReadOnly NewsFolder As String = Path.Combine(Root, "profile", "News")
    ''' <summary>
    ''' Each port is taken from FreePort when the fixture is constructed, before any server starts.
    ''' </summary>
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly FtpPort As Integer = FreePort()
    Private ReadOnly _Processes As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(DataFolder)
        ' Uploads are expected in the images and audio subfolders of the FTP root, which are
        ' created here.
        Directory.CreateDirectory(Path.Combine(FtpFolder, "images"))
        Directory.CreateDirectory(Path.Combine(FtpFolder, "audio"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(RepoRoot, "stubs", "sample", "News"), NewsFolder)
        Dim ini As String = Path.Combine(NewsFolder, "CMSPublish.ini")
        ' The copied profile INI has its ports rewritten; only a port followed by a slash is
        ' replaced, so with HTTP port 51234, :18080/ becomes :51234/.
        File.WriteAllText(ini, File.ReadAllText(ini).Replace(":18080/", ":" & HttpPort & "/").Replace(":12121/", ":" & FtpPort & "/"))
        ' Where builds exist in several folders, the most recently written NewsServer.dll is used.
        Dim newsServer As String = Directory.GetFiles(Path.Combine(RepoRoot, "stubs", "NewsServer", "bin"), "NewsServer.dll", SearchOption.AllDirectories).OrderBy(Function(f) File.GetLastWriteTime(f)).Last
        ' The server gets the data folder, both ports and the password as arguments, and Start
        ' waits for both the SQL and the HTTP port to accept connections.
        Start("dotnet", String.Format("""{0}"" ""{1}"" {2} {3} {4}", newsServer, DataFolder, SqlPort, HttpPort, HttpPassword), SqlPort, HttpPort)
        ' The FTP server serves the FTP folder to the one user on the chosen port, with -w
        ' allowing writes.
        Start("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u {2} -P {3}", FtpPort, FtpFolder, FtpUser, FtpPassword), FtpPort)
    End Sub

    Public ReadOnly Property SqlServer() As String
        Get
            ' Callers add their own prefix to this: NewEndpoint adds the OLE DB provider, and
            ' Execute adds the News catalog.
            Return "Data Source=127.0.0.1," & SqlPort & ";User ID=news;Password=news"
        End Get
    End Property

    ''' <summary>
    ''' An endpoint set up as frmMain.cmdSend_Click does from the sample INI, with the stand-ins'
    ''' ports; messages collects what it reports.
    ''' </summary>
    Public Function NewEndpoint(ByVal messages As List(Of String)) As GardaLinNewsEndpoint
        ' The field names are the story columns the queries read; other tests change BodyField,
        ' AudioFormat, AudioBitRate, FtpImageUrl or HTTPPassword after this call.
        Dim endpoint As New GardaLinNewsEndpoint With {
            .ConnectionString = "Provider=SQLOLEDB;" & SqlServer & ";DataTypeCompatibility=80", .Database = "News", .DataLocation = NewsFolder & "\", .CategoryID = 2,
            .TitleField = "Title", .AbstractField = "Abstract", .BodyField = "Body",
            .FtpImageUrl = "ftp://127.0.0.1:" & FtpPort & "/images/", .FtpAudioUrl = "ftp://127.0.0.1:" & FtpPort & "/audio/",
            .HttpUrl = "http://127.0.0.1:" & HttpPort & "/publish",
            .FTPUsername = FtpUser, .FTPPassword = FtpPassword, .HTTPPassword = HttpPassword,
            .EncoderAuthor = "Newsroom", .EncoderCopyright = "(c) Newsroom", .EncoderDescription = "Story audio", .EncoderTitle = "News story",
            .AudioBitRate = 128, .AudioFrequency = 44100, .AudioFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3}
        ' Each UIMessage is appended to the caller's list in the order raised, so tests read the
        ' latest report with Last.
        AddHandler endpoint.UIMessage, Sub(sender, e) messages.Add(CType(e, GardaLinNewsEndpoint.MessageEventArgs)._Message)
        Return endpoint
    End Function

    ''' <summary>
    ''' Runs statements on the stand-in's News database (made from the schema on first use).
    ''' </summary>
    Public Sub Execute(ByVal sql As String)
        Using connection As New System.Data.SqlClient.SqlConnection("Initial Catalog=News;" & SqlServer)
            connection.Open()
            Using command As New System.Data.SqlClient.SqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function PublishedStories() As String()
        ' Each successful send adds one file here; tests take a listing before and after and
        ' expect exactly one difference.
        Return Directory.GetFiles(Path.Combine(DataFolder, "published"))
    End Function

    Private Sub Start(ByVal program As String, ByVal arguments As String, ByVal ParamArray ports As Integer())
        ' Output and error are redirected and read asynchronously so the child cannot block on a
        ' full pipe; no handler keeps the lines.
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim started As Process = Process.Start(info)
        started.BeginOutputReadLine()
        started.BeginErrorReadLine()
        _Processes.Add(started)
        For Each port As Integer In ports
            ' Each port gets its own 30-second allowance.
            Dim deadline As Date = Now.AddSeconds(30)
            Do
                Try
                    Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As Net.Sockets.SocketException When Now < deadline
                    Threading.Thread.Sleep(200)
                End Try
            Loop
        Next
    End Sub

    Public Shared Function FreePort() As Integer
        ' Binding to port 0 lets the system pick an unused port, which is read back before the
        ' listener is released.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Function FindRepoRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(folder, "stubs", "NewsServer"))
            ' Trimming the trailing slash makes each pass go up exactly one level, for example
            ' /repo/bin/Debug/ to /repo/bin, then /repo.
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running As Process In _Processes
            ' Only servers still running are killed, before their folders are deleted.
            If Not running.HasExited Then running.Kill()
        Next
        ' Deleting the root removes the data, FTP and profile folders together.
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one Servers for every class marked Collection("Servers") and disposes it after the
''' last of them; those classes do not run in parallel with one another.
''' </summary>
<CollectionDefinition("Servers")>
Public Class ServersCollection
    Implements ICollectionFixture(Of Servers)
End Class

''' <summary>
''' Base of the tests that share the servers; _Messages collects what the endpoint reports.
''' </summary>
Public MustInherit Class ServersTest
    Protected ReadOnly _Servers As Servers
    ''' <summary>
    ''' A new list for each fact, since xUnit constructs the test class once per fact.
    ''' </summary>
    Protected ReadOnly _Messages As New List(Of String)

    Protected Sub New(ByVal servers As Servers)
        _Servers = servers
    End Sub
End Class
