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
        Dim story As Dictionary(Of String, Object) = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(kept)
        Assert.Equal("Council approves new bridge", Net.WebUtility.HtmlDecode(story("title")))
        Assert.Equal("The town council voted on Tuesday to build a second bridge across the river. Work starts next spring & is due to end in 2028.", Net.WebUtility.HtmlDecode(story("body")))
        Assert.Contains("&amp;", story("body"))
        Assert.Equal(2, story("category"))
        Assert.Equal("1001-1.png", story("image"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(_Servers.NewsFolder, "StoryFiles", "1001-bridge.png")), File.ReadAllBytes(Path.Combine(_Servers.FtpFolder, "images", "1001-1.png")))
        Assert.Equal("Story published OK.", _Messages.Last)
    End Sub

    <Fact>
    Public Sub Send_with_wrong_password_keeps_nothing_and_reports_status()
        _Servers.Execute("INSERT INTO Stories VALUES (4001, 'Short', 'A title', 'An abstract', 'A body', '2026-12-15'); INSERT INTO StoryAttachments VALUES (4001, 'pic.png', 1)")
        File.Copy(Path.Combine(_Servers.NewsFolder, "StoryFiles", "1001-bridge.png"), Path.Combine(_Servers.NewsFolder, "StoryFiles", "4001-pic.png"))
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        endpoint.HTTPPassword = "wrong"
        Dim before As String() = _Servers.PublishedStories()

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.Ok, endpoint.ReadNewsStory(4001))
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.ContentError, endpoint.Send())

        Assert.Equal("403 Forbidden", _Messages.Last)
        Assert.Equal(before, _Servers.PublishedStories())
        Assert.False(File.Exists(Path.Combine(_Servers.FtpFolder, "images", "4001-1.png")))
    End Sub
End Class
