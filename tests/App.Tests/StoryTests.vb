''' <summary>
''' Checks how ReadNewsStory reports failures, using endpoints from the shared fixture or built by
''' hand. A story ID that is absent, or whose body is only spaces, gives NoStory. An unreachable
''' server, or a body mapping to a column the query cannot find, gives DatabaseConnectionError with
''' a message naming the cause.
''' </summary>
<Collection("Servers")>
Public Class StoryTests
    Inherits ServersTest

    Public Sub New(ByVal servers As Servers)
        MyBase.New(servers)
    End Sub

    <Fact>
    Public Sub ReadNewsStory_of_missing_or_empty_story_is_NoStory()
        ' Story 3001's body is two spaces, so whitespace alone must count as empty.
        _Servers.Execute("INSERT INTO Stories VALUES (3001, 'Short', 'A title', 'An abstract', '  ', '2026-12-15')")
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.NoStory, endpoint.ReadNewsStory(9999))
        Assert.Contains("Error reading News Story: Story with ID 9999 could not be read.", _Messages)
        Assert.Equal(GardaLinNewsEndpoint.StatusCode.NoStory, _Servers.NewEndpoint(_Messages).ReadNewsStory(3001))
        Assert.Equal("Body field (Body) is empty.", _Messages.Last)
    End Sub

    <Fact>
    Public Sub ReadNewsStory_without_server_is_DatabaseConnectionError()
        ' Nothing listens on a fresh port, and Connect Timeout=1 keeps the failed connection to
        ' about a second.
        Dim endpoint As New GardaLinNewsEndpoint With {.Database = "News", .ConnectionString = "Data Source=127.0.0.1," & Servers.FreePort() & ";User ID=news;Password=news;Connect Timeout=1"}

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.DatabaseConnectionError, endpoint.ReadNewsStory(1001))
    End Sub

    <Fact>
    Public Sub ReadNewsStory_with_mapping_to_missing_column_reports_query_error()
        Dim endpoint As GardaLinNewsEndpoint = _Servers.NewEndpoint(_Messages)
        ' Text is not a column the story query can read, so the query itself fails and the message
        ' names the column.
        endpoint.BodyField = "Text"

        Assert.Equal(GardaLinNewsEndpoint.StatusCode.DatabaseConnectionError, endpoint.ReadNewsStory(1001))
        Assert.StartsWith("Critical Error querying News database : ", _Messages.Last)
        Assert.Contains("Text", _Messages.Last)
    End Sub
End Class
