''' <summary>
''' Runs publishing end to end against the shared servers. Each fact builds an endpoint from the
''' fixture, reads a story from the database and sends it. It then checks the new file in the
''' published folder, the FTP folder and the messages the endpoint raised. Because the fixture is
''' shared, facts insert their own story IDs and compare the published listing before and after.
''' They cover a story with and without an image, an unreachable FTP port, a wrong HTTP password and
''' closing the main window while a send is queued.
''' </summary>
<Collection("Servers")>
Public Class PublishTests
    Inherits ServersTest

    Public Sub New(ByVal servers As Servers)
        MyBase.New(servers)
    End Sub

    <Fact>
    Public Sub Send_publishes_story_and_uploads_its_image()
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        Dim before As String() = _Servers.PublishedStories()

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(1001))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.Send())

        Dim kept As String = File.ReadAllText(_Servers.PublishedStories().Except(before).Single)
        ' The published file is JSON, and JavaScriptSerializer returns its fields as Object, so
        ' title and body are HTML-decoded before the text is compared.
        Dim story As Dictionary(Of String, Object) = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(kept)
        Assert.Equal("Council approves new bridge", Net.WebUtility.HtmlDecode(story("title")))
        Assert.Equal("The town council voted on Tuesday to build a second bridge across the river. Work starts next spring & is due to end in 2028.", Net.WebUtility.HtmlDecode(story("body")))
        ' The raw body must still hold the encoded ampersand, so the sent text is HTML-encoded
        ' rather than plain.
        Assert.Contains("&amp;", story("body"))
        Assert.Equal(2, story("category"))
        ' The image field names the upload as story ID, hyphen, 1 and the source extension, not
        ' the stored file name 1001-bridge.png.
        Assert.Equal("1001-1.png", story("image"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(_Servers.NewsFolder, "StoryFiles", "1001-bridge.png")), File.ReadAllBytes(Path.Combine(_Servers.FtpFolder, "images", "1001-1.png")))
        Assert.Equal("Story published OK.", _Messages.Last)

        ' The next story on the same endpoint has no image: none is announced or uploaded for it.
        _Servers.Execute("INSERT INTO Stories VALUES (4002, 'Short', 'A title', 'An abstract', 'A body', '2026-12-15')")
        ' The listing is taken again so that Single below picks out only the second send's file.
        before = _Servers.PublishedStories()
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(4002))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.Send())
        Assert.Contains("""image"":null", File.ReadAllText(_Servers.PublishedStories().Except(before).Single))
        Assert.False(File.Exists(Path.Combine(_Servers.FtpFolder, "images", "4002-1.png")))
    End Sub

    <Fact>
    Public Sub Send_with_ftp_server_down_reports_it_and_releases_the_image()
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        ' FreePort hands back a port whose listener has just been stopped, so the FTP connection
        ' finds nothing listening.
        endpoint.FtpImageUrl = "ftp://127.0.0.1:" & Servers.FreePort() & "/images/"

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(1001))
        endpoint.Send()

        Assert.Contains(_Messages, Function(message) message.StartsWith("Error opening FTP output stream"))
        ' Opening with FileShare.None fails while anything still holds the image open, so reaching
        ' End Using is itself the check.
        Using image As New FileStream(Path.Combine(_Servers.NewsFolder, "StoryFiles", "1001-bridge.png"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    ''' <summary>
    ''' The window as Load leaves it for the sample profile; Send is pressed and the window closed at
    ''' once, while the story is still being sent.
    ''' </summary>
    <Fact>
    Public Sub Window_closes_only_once_the_queued_send_has_published()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim before As String() = _Servers.PublishedStories()
        Dim form As New frmMain
        ' The window's handle, which Show would create, lets its handlers Invoke; Load is not run.
        Dim handle As IntPtr = form.Handle
        ' These private fields are set by reflection in place of Load; the data location ends in a
        ' backslash, as in NewEndpoint.
        GetType(frmMain).GetField("_Connect", flags).SetValue(form, _Servers.SqlServer)
        GetType(frmMain).GetField("_Database", flags).SetValue(form, "News")
        GetType(frmMain).GetField("_MyriadDataLocation", flags).SetValue(form, _Servers.NewsFolder & "\")
        GetType(frmMain).GetField("_StoryId", flags).SetValue(form, "1001")
        ' One category with value 2 is bound so the combo box has a selected value for the send.
        form.cboCategory.DataSource = New List(Of ComboItem) From {New ComboItem("Sport", "2")}
        form.cboCategory.ValueMember = "Value"

        GetType(frmMain).GetMethod("cmdSend_Click", flags).Invoke(form, {form.cmdSend, EventArgs.Empty})
        form.Close()

        ' The first Close must not dispose the form while the send is still outstanding.
        Assert.False(form.IsDisposed)
        Dim deadline As Date = Now.AddSeconds(30)
        ' DoEvents lets the queued send and its Invoke calls run on this thread, Close is retried
        ' on each pass, and after 30 seconds the loop gives up so the assertion below fails.
        Do Until form.IsDisposed OrElse Now > deadline
            Windows.Forms.Application.DoEvents()
            form.Close()
        Loop
        Assert.True(form.IsDisposed)
        ' Exactly one new story file shows that the queued send finished before the window went
        ' away.
        Assert.Single(_Servers.PublishedStories().Except(before))
    End Sub

    <Fact>
    Public Sub Send_with_wrong_password_keeps_nothing_and_reports_status()
        ' Story 4001 gets its own attachment row and image copy, so the fact can see whether its
        ' image reaches the FTP folder after the post is refused.
        _Servers.Execute("INSERT INTO Stories VALUES (4001, 'Short', 'A title', 'An abstract', 'A body', '2026-12-15'); INSERT INTO StoryAttachments VALUES (4001, 'pic.png', 1)")
        File.Copy(Path.Combine(_Servers.NewsFolder, "StoryFiles", "1001-bridge.png"), Path.Combine(_Servers.NewsFolder, "StoryFiles", "4001-pic.png"))
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        endpoint.HTTPPassword = "wrong"
        Dim before As String() = _Servers.PublishedStories()

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(4001))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.ContentError, endpoint.Send())

        ' The refused post is reported as ContentError, with the server's status line as the final
        ' message.
        Assert.Equal("403 Forbidden", _Messages.Last)
        Assert.Equal(before, _Servers.PublishedStories())
        Assert.False(File.Exists(Path.Combine(_Servers.FtpFolder, "images", "4001-1.png")))
    End Sub
End Class
