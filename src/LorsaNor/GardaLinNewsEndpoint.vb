' Reads a news story from a SQL Server database and publishes it to a web endpoint, uploading its
' image and audio attachments by FTP. Callers set connection, field and endpoint properties, then
' call ReadNewsStory to fill the shared _StoryParams structure, and may call AddImage or AddAudio.
' Send then works out the destination attachment names, POSTs the story text as JSON through
' Publish, uploads the image, and encodes and uploads the audio. Progress and messages go out
' through events rather than return values, and failures are mostly reported as messages and
' status codes, not exceptions.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net


Namespace LorsaNor

Public Class GardaLinNewsEndpoint

#Region "Data Types"
    ''' <summary>
    ''' Good is 2, not 1. Only ReadNewsStory sets the state, and it returns Ok only when the state
    ''' ends as Good.
    ''' </summary>
    Private Enum StoryState As Integer
        Bad
        Good = 2
    End Enum

    ''' <summary>
    ''' Holds the one story being published. ReadNewsStory fills the text, ID and image path,
    ''' AddImage and AddAudio set local paths, and CreateAttachmentFilenames fills the destination
    ''' names. Being a structure held in a field, its members keep their values from one story to
    ''' the next until they are overwritten.
    ''' </summary>
    Private Structure NewsEndPointParams
        Public Title As String
        Public Abstract As String
        Public Body As String
        Public Category As Integer
        Public ImageLocalPath As String
        Public ImageDestinationFilename As String
        Public AudioLocalPath As String
        Public AudioDestinationFilename As String
        Public State As StoryState
        Public ID As Integer
    End Structure

    ''' <summary>
    ''' Send returns only Ok or ContentError, and ReadNewsStory returns Ok, NoStory or
    ''' DatabaseConnectionError. The other codes come from private steps such as Publish and
    ''' EncodeAudioFile.
    ''' </summary>
    Public Enum StatusCode As Integer
        Ok = 0
        ProfileNotFound = 10
        NoStory = 11
        DatabaseConnectionError = 12
        RegistryError = 13
        EncoderError = 14
        ConversionError = 15
        WebRequestError = 16
        ContentError = 17
    End Enum

    ''' <summary>
    ''' Serialized by DataContractJsonSerializer in Publish, so each field name becomes a JSON key,
    ''' for example "abstract" from the escaped [abstract] field.
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Private Class NewsEndPointSendParams
        <Runtime.Serialization.DataMember()> _
        Protected Friend title As String
        <Runtime.Serialization.DataMember()> _
        Protected Friend [abstract] As String
        <Runtime.Serialization.DataMember()> _
        Protected Friend body As String
        <Runtime.Serialization.DataMember()> _
        Protected Friend category As Integer
        <Runtime.Serialization.DataMember()> _
        Protected Friend pass As String
        <Runtime.Serialization.DataMember()> _
        Protected Friend image As String
        <Runtime.Serialization.DataMember()> _
        Protected Friend audio As String
    End Class

    ''' <summary>
    ''' Every event is declared with a plain EventArgs, so UIMessage handlers must cast to this type
    ''' to reach _Message, and that field is visible only inside the assembly or to derived types.
    ''' </summary>
    Public Class MessageEventArgs
        Inherits System.EventArgs
        Protected Friend _Message As String
        Public Sub New(ByRef Message As String)
            _Message = Message
        End Sub
    End Class
#End Region

#Region "Constants"
    ''' <summary>
    ''' Used as the TOP limit when reading attachments, so at most one image row is read. The upload
    ''' code always names that image with index 1.
    ''' </summary>
    Private Const MAX_IMAGES As Integer = 1
    Private Const HTTP_CONTENT_TYPE As String = "application/json"
#End Region

#Region "Member variables"
    ''' <summary>
    ''' State shared by every method. It is written in ReadNewsStory, AddImage, AddAudio, CategoryID
    ''' and CreateAttachmentFilenames, and read by Publish and the upload steps.
    ''' </summary>
    Private _StoryParams As NewsEndPointParams
    Private _DataLocation As String = ""
    Private _Database As String = ""
    ''' <summary>
    ''' Filled only through the ConnectionString setter. ReadNewsStory puts "Initial
    ''' Catalog=&lt;Database&gt;;" in front of it.
    ''' </summary>
    Private _ConnStr As String = ""
    ''' <summary>
    ''' Send shows this text when Publish fails. Publish sets it from an HTTP error response, and
    ''' FTPSendFile sets it when the FTP stream cannot be opened.
    ''' </summary>
    Private _LastError As String = ""

    Public Property FTPServer() As String = ""

    Public Property FTPDirectory() As String = ""

    Public Property FTPUsername() As String = ""

    Public Property FTPPassword() As String = ""

    Public Property HTTPPassword() As String = ""
    Public Property HttpUrl() As String = ""
    Public Property FtpImageUrl() As String = ""

    Public Property FtpAudioUrl() As String = ""

    ''' <summary>
    ''' These hold database column names. They are placed in the SELECT list and then used to read
    ''' the row by name.
    ''' </summary>
    Public Property TitleField() As String = ""
    Public Property AbstractField() As String = ""
    Public Property BodyField() As String = ""

    Public Property EncoderAuthor() As String = ""
    Public Property EncoderCopyright() As String = ""
    Public Property EncoderDescription() As String = ""
    Public Property EncoderTitle() As String = ""

    ''' <summary>
    ''' Reset at the start of each Send. EncodeAudioFile adds the encoded temporary file to it after
    ''' a successful conversion.
    ''' </summary>
    Private _TempFiles As List(Of String)

    ''' <summary>
    ''' These are used as encoder settings by EncodeAudioFile. The format also picks the file
    ''' extension through GetAudioFileExtension.
    ''' </summary>
    Private _AudioBitRate As UInt16 = 16
    Private _AudioFrequency As UInt16 = PSqAUDIOFILE2Lib.FrequencyConstants.FQ_44_KHZ
    Private _AudioFormat As PSqAUDIOFILE2Lib.FormatTypeConstants = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised with a MessageEventArgs carrying status or error text. Many failures are reported
    ''' only through this event.
    ''' </summary>
    Public Event UIMessage(ByVal sender As Object, ByVal e As EventArgs)

    Public Event PublishingStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event PublishingCompleted(ByVal sender As Object, ByVal e As EventArgs)

    Public Event ImageUploadStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ImageUploadProgress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
    Public Event ImageUploadCompleted(ByVal sender As Object, ByVal e As EventArgs)

    Public Event AudioUploadStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event AudioUploadProgress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
    Public Event AudioUploadCompleted(ByVal sender As Object, ByVal e As EventArgs)

    Public Event AudioEncodingStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event AudioEncodingProgress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
    Public Event AudioEncodingCompleted(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "Interface"
    ''' <summary>
    ''' Publishes the story read by ReadNewsStory. Destination names must exist before Publish,
    ''' because the JSON refers to them, and the text is sent before any upload. PublishingCompleted
    ''' is raised on every return path. Image and audio upload failures are only reported as
    ''' messages, so Send can still return Ok after them.
    ''' </summary>
    Public Function Send() As StatusCode
        'Send the URL request and all files to sent

        PSDebug.EnterMethod()

        RaiseEvent PublishingStarted(Me, EventArgs.Empty)

        'Check temp files being created and destroyed
        _TempFiles = New List(Of String)

        'Connect
        RaiseEvent UIMessage(Me, New MessageEventArgs("Connecting"))
        ' Errors caught below are reported as messages, and Send then returns ContentError.
        Try

            'Send the story text 
            'The story is passed to the endpoint as a set of parameters
            'Funduring the endpoint will 'pull' attachements from an FTP directory
            RaiseEvent UIMessage(Me, New MessageEventArgs("Sending content"))

            'Check files exist and have names
            If Not CreateAttachmentFilenames() Then
                RaiseEvent UIMessage(Me, New MessageEventArgs("Error creating output HTML"))
                RaiseEvent PublishingCompleted(Me, EventArgs.Empty)

                Return StatusCode.ContentError
            End If

            'Send text
            If Me.Publish <> StatusCode.Ok Then
                RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
                RaiseEvent PublishingCompleted(Me, EventArgs.Empty)

                Return StatusCode.ContentError
            End If

            'Send images
            Call SendImages()

            ' Audio is optional. Nothing is encoded or uploaded unless AddAudio stored an existing
            ' file path, and the upload runs only if encoding returned Ok.
            If My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
                RaiseEvent UIMessage(Me, New MessageEventArgs("Encoding audio"))
                'Encode the audio .wav file into .mp3 ready for upload
                If EncodeAudioFile(_StoryParams.AudioLocalPath) = StatusCode.Ok Then
                    Call SendAudio()
                End If
            End If


        Catch ex As Exception
            RaiseEvent UIMessage(Me, New MessageEventArgs("Error sending content: " & ex.Message))
            RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
            PSDebug.Append("Error sending content: " & ex.Message, DebugMode.Normal, DebugIndent.Outdent)
            Return StatusCode.ContentError
        End Try

        RaiseEvent UIMessage(Me, New MessageEventArgs("Story published OK."))
        PSDebug.ExitMethod()

        RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
        Return StatusCode.Ok
    End Function

    ''' <summary>
    ''' Opens its own connection, reads the configured title, abstract and body columns for one
    ''' story, and rejects the story if any of them is blank. When the story is good it reads the
    ''' first attachment row for the image path and records the ID. Returns NoStory when the row is
    ''' missing or a field is blank.
    ''' </summary>
    Public Function ReadNewsStory(ByVal StoryID As Integer) As StatusCode
        PSDebug.EnterMethod()

        RaiseEvent UIMessage(Me, New MessageEventArgs("Reading News Story"))

        'Open Database connection
        Dim dbSCS As String = "Initial Catalog=" & _Database & ";" & _ConnStr
        Dim cn As SqlConnection
        Try
            cn = New SqlConnection(dbSCS)
            cn.Open()

        Catch ex As Exception
            PSDebug.ExitMethod("Error opening database connection (" & _Database & ") : " & ex.Message)
            Return StatusCode.DatabaseConnectionError
        End Try

        'Read the News Story
        Dim sCommand As String

        PSDebug.Append("Reading Story ID " & StoryID.ToString)

        ' WebBodyShort is always selected. This branch leaves out the extra leading column when
        ' one of the configured fields already names it, so the column is not selected twice.
        If StrComp(Me.TitleField, "WebBodyShort", CompareMethod.Text) = 0 Or _
            StrComp(Me.AbstractField, "WebBodyShort", CompareMethod.Text) = 0 Or _
            StrComp(Me.BodyField, "WebBodyShort", CompareMethod.Text) = 0 Then
            ' Any "]" in a field name is doubled to stay inside the brackets; for example Title]x
            ' becomes [Title]]x]. StoryID is an Integer, so the WHERE clause only ever receives
            ' digits.
            sCommand = "SELECT [" & Replace(Me.TitleField, "]", "]]") & "],[" & Replace(Me.AbstractField, "]", "]]") & "],[" & Replace(Me.BodyField, "]", "]]") & "],[Created] FROM [Stories] WHERE [Reference] = " & StoryID.ToString
        Else
            'Need webbodyshort for image detection
            sCommand = "SELECT [WebBodyShort],[" & Replace(Me.TitleField, "]", "]]") & "],[" & Replace(Me.AbstractField, "]", "]]") & "],[" & Replace(Me.BodyField, "]", "]]") & "],[Created] FROM [Stories] WHERE [Reference] = " & StoryID.ToString
        End If

        Dim cmd As New SqlCommand(sCommand, cn)
        Dim reader As SqlDataReader
        Try
            reader = cmd.ExecuteReader
        Catch ex As Exception
            RaiseEvent UIMessage(Me, New MessageEventArgs("Critical Error querying News database : " & ex.Message))
            cn.Close()

            PSDebug.ExitMethod("Critical Error querying News database : " & ex.Message)
            Return StatusCode.DatabaseConnectionError
        End Try

        'Extract story
        _StoryParams.State = StoryState.Bad
        If reader.Read Then

            ' Concatenating with "" turns a DBNull column into an empty string, which the blank
            ' checks below then catch.
            _StoryParams.Title = reader.Item(TitleField) & ""
            _StoryParams.Abstract = reader.Item(AbstractField) & ""
            _StoryParams.Body = reader.Item(BodyField) & ""
            _StoryParams.State = StoryState.Good

        Else
            RaiseEvent UIMessage(Me, New MessageEventArgs("Error reading News Story: Story with ID " & StoryID & " could not be read."))

            PSDebug.Append("Error reading News Story: Story with ID " & StoryID & " could not be read.")
        End If
        reader.Close()

        'Warn if empty
        If String.IsNullOrEmpty((Me._StoryParams.Title & "").Trim) Then
            _StoryParams.State = StoryState.Bad
            ' Each failing check overwrites _LastError and raises its own message, so if several
            ' fields are blank, _LastError keeps the message for the body field, which is checked
            ' last.
            _LastError = "Title field (" & Me.TitleField & ") is empty."
            RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
        End If
        If String.IsNullOrEmpty((Me._StoryParams.Abstract & "").Trim) Then
            _StoryParams.State = StoryState.Bad
            _LastError = "Abstract field (" & Me.AbstractField & ") is empty."
            RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
        End If
        If String.IsNullOrEmpty((Me._StoryParams.Body & "").Trim) Then
            _StoryParams.State = StoryState.Bad
            _LastError = "Body field (" & Me.BodyField & ") is empty."
            RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
        End If

        'Get attachments
        If _StoryParams.State = StoryState.Good Then
            'Get image attachments
            cmd.CommandText = "SELECT TOP " & MAX_IMAGES & " [ImageFilename] FROM [StoryAttachments] WHERE [StoryReference] = " & StoryID.ToString & _
                " ORDER BY [position]"
            ' The command is reused with new text. The earlier reader was closed first because a
            ' connection allows only one open reader unless multiple active result sets are
            ' enabled.
            reader = cmd.ExecuteReader
            If reader.Read Then
                ' Without an attachment row the story has no image, so a path kept from a previous
                ' story is cleared.
                Me._StoryParams.ImageLocalPath = GetAttachmentFullPath(reader("imagefilename") & "", StoryID.ToString)
            Else
                Me._StoryParams.ImageLocalPath = ""
            End If
            reader.Close()

            Me._StoryParams.ID = StoryID
        End If

        cn.Close()

        PSDebug.ExitMethod()

        ' IIf returns Object, which is converted back to StatusCode here.
        Return IIf(_StoryParams.State = StoryState.Good, StatusCode.Ok, StatusCode.NoStory)
    End Function

    ''' <summary>
    ''' Builds the on-disk path of a stored attachment. For example, DataLocation "D:\Data", story
    ''' 42 and "pic.jpg" give "D:\Data\StoryFiles\42-pic.jpg". It returns "" for a blank filename or
    ''' a missing data folder, and later FileExists checks treat that as having no image.
    ''' </summary>
    Private Function GetAttachmentFullPath(ByVal filename As String, ByVal storyID As String) As String
        'Returns the filename of the given attachment as it is saved on disk
        'Empty string indicates error - this function should never fail or it will also halt database updates
        PSDebug.EnterMethod()

        If filename.Trim.Length = 0 Then
            PSDebug.ExitMethod("Empty Filename")
            Return ""
        End If

        If Not My.Computer.FileSystem.DirectoryExists(_DataLocation) Then
            PSDebug.ExitMethod("Myriad File Locations not found (" & _DataLocation & ")")
            Return ""
        End If

        'Stored files have the story ID appended to the front of their filename
        Dim sFilename As String = storyID & "-" & filename

        Dim sFilePath As String = _DataLocation
        If Not sFilePath.EndsWith("\") Then sFilePath = sFilePath & "\"

        ' A backslash was added above only when needed, so DataLocation may be given with or
        ' without one.
        sFilePath = sFilePath & "StoryFiles\" & sFilename

        PSDebug.ExitMethod()
        Return sFilePath
    End Function
#End Region

#Region "Private implementation"

    ''' <summary>
    ''' Uploads the encoded temporary file, not the original recording. Its remote name comes from
    ''' GetDestinationAudioFilename, so it matches the name Publish already sent.
    ''' </summary>
    Private Sub SendAudio()
        'Uploads Audio to FTP location specified by FTP address

        PSDebug.EnterMethod()

        'Recreate filename, but with the correct extension
        If My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
            'Only 1 audio clip allowed
            'Add audio
            Try
                RaiseEvent UIMessage(Me, New MessageEventArgs("Uploading audio"))
                RaiseEvent AudioUploadStarted(Me, EventArgs.Empty)
                ' Rebuilds the temporary path EncodeAudioFile wrote, so the two must stay in step.
                ' For example, C:\in\Clip.WAV with MP3 gives Temp\Clip.mp3.
                FTPSendFile(FtpAudioUrl, _
                    My.Computer.FileSystem.SpecialDirectories.Temp & "\" & Path.GetFileName(System.Text.RegularExpressions.Regex.Replace(_StoryParams.AudioLocalPath, ".wav", GetAudioFileExtension(_AudioFormat), Text.RegularExpressions.RegexOptions.IgnoreCase)), _
                            GetDestinationAudioFilename(_StoryParams.AudioLocalPath, _StoryParams.ID, 1), _
                            False)
            Catch ex As Exception
                PSDebug.ExitMethod("Error uploading audio : " & ex.Message)
                RaiseEvent UIMessage(Me, New MessageEventArgs("Error uploading audio: " & ex.Message))
            End Try
        Else
            PSDebug.ExitMethod("No files to send")
            Exit Sub
        End If

        RaiseEvent AudioUploadCompleted(Me, EventArgs.Empty)

        PSDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Uploads the single image, if one was found, under the same destination name
    ''' CreateAttachmentFilenames gave it.
    ''' </summary>
    Private Sub SendImages()
        'Uploads images to FTP location specified by FTP address

        PSDebug.EnterMethod()

        'Add image 1
        If My.Computer.FileSystem.FileExists(_StoryParams.ImageLocalPath) Then
            Dim sImageFilename As String
            'Recreate filename, but with the correct extension
            Try
                RaiseEvent UIMessage(Me, New MessageEventArgs("Uploading image"))
                sImageFilename = GetDestinationFilename(_StoryParams.ImageLocalPath, _StoryParams.ID, 1)
                RaiseEvent ImageUploadStarted(Me, EventArgs.Empty)
                FTPSendFile(FtpImageUrl, _
                        _StoryParams.ImageLocalPath, _
                        sImageFilename, _
                        True)
            Catch ex As Exception
                PSDebug.Append("Error uploading image: " & ex.Message)
                RaiseEvent UIMessage(Me, New MessageEventArgs("Error uploading image: " & ex.Message))
            End Try
        Else
            PSDebug.ExitMethod("No files to send")
            Exit Sub
        End If

        ' Raised even when the upload failed and was reported through the catch above. It is not
        ' raised when there was no file.
        RaiseEvent ImageUploadCompleted(Me, EventArgs.Empty)

        PSDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Streams one local file to DestDir plus DestFileName in binary passive mode, raising the
    ''' image or audio progress event after each block. Failures are reported as UIMessage events
    ''' and the method returns without raising an exception.
    ''' </summary>
    Private Sub FTPSendFile(ByRef DestDir As String, ByRef LocalFilePath As String, ByRef DestFileName As String, ByRef bIsImage As Boolean)
        'Copies the specified file to the specified FTP destination
        'bIsImage = True -> send End Story progress event
        'bIsImage = False -> audio upload event

        PSDebug.EnterMethod()

        If Not My.Computer.FileSystem.FileExists(LocalFilePath) Then
            PSDebug.ExitMethod("File not found : " & LocalFilePath)
            Exit Sub
        End If

        PSDebug.Append("Creating FTP request")

        RaiseEvent UIMessage(Me, New MessageEventArgs("Uploading " & Path.GetFileName(LocalFilePath)))

        Dim nFilesize As Long = My.Computer.FileSystem.GetFileInfo(LocalFilePath).Length

        Dim tRequest As Net.FtpWebRequest
        Try
            ' The URL is plain concatenation, so DestDir must end with "/".
            tRequest = Net.WebRequest.Create(DestDir & DestFileName)
        Catch ex As Exception
            RaiseEvent UIMessage(Me, New MessageEventArgs("Error Uploading " & Path.GetFileName(LocalFilePath) & ":" & ex.Message))
            Exit Sub
        End Try

        tRequest.Credentials = New Net.NetworkCredential(FTPUsername, FTPPassword)
        tRequest.KeepAlive = False 'Keep open now seems erratic and can catch the destination server out
        tRequest.UseBinary = True
        tRequest.EnableSsl = False 'Using HTTP for security so no need
        tRequest.UsePassive = True

        tRequest.Method = Net.WebRequestMethods.Ftp.UploadFile

        PSDebug.Append("Reading file " & LocalFilePath)

        ' Despite its name, ResponseStream is the local source file. RequestStream is the FTP
        ' upload stream.
        Using ResponseStream As FileStream = New FileStream(LocalFilePath, FileMode.Open)
            Dim RequestStream As Stream

            Try
                RequestStream = tRequest.GetRequestStream
            Catch ex As Exception
                RaiseEvent UIMessage(Me, New MessageEventArgs("Error opening FTP output stream : " & ex.Message))
                _LastError = ex.Message
                PSDebug.ExitMethod("Error opening FTP output stream : " & ex.Message)
                Exit Sub
            End Try

            'Loop until file read fully
            Dim fileBuffer(8192) As Byte
            Dim count As Int32
            Dim completed As Long = 0 'Track bytes transferred
            PSDebug.Append("Writing file")
            Dim xPercent As Double

            ' Example: a 20000-byte file with the 8193-byte buffer is read as 8193, 8193, 3614 and
            ' then 0. Progress runs 40.965, 81.93 and 100, then 100 again on the final empty read.
            Do While True
                count = ResponseStream.Read(fileBuffer, 0, fileBuffer.Length)
                RequestStream.Write(fileBuffer, 0, count)
                completed += count

                xPercent = (completed / nFilesize) * 100
                ' ProgressChangedEventArgs takes an Integer percentage, so the Double is rounded;
                ' 40.965 becomes 41.
                If bIsImage = True Then
                    'Assumption is always one file only
                    RaiseEvent ImageUploadProgress(Me, New ProgressChangedEventArgs(xPercent, Nothing))
                Else
                    RaiseEvent AudioUploadProgress(Me, New ProgressChangedEventArgs(xPercent, Nothing))
                End If

                ' The exit check comes after the write and the event, so the last read, which
                ' returns zero bytes, writes nothing and reports the final percentage again.
                If count = 0 Then Exit Do
            Loop

            'Close files
            ResponseStream.Close()
            PSDebug.Append("Closing file")
            RequestStream.Flush()
            RequestStream.Close()
        End Using

        ' Reached only after a complete transfer, so a successful upload clears any earlier FTP
        ' error text.
        _LastError = ""

        PSDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' POSTs the story as JSON to HttpUrl with the password and attachment names. Returns
    ''' WebRequestError when the request cannot be created or the server rejects it, and Ok
    ''' otherwise.
    ''' </summary>
    Private Function Publish() As StatusCode
        PSDebug.EnterMethod()

        Dim http As HttpWebRequest
        Try
            http = CType(HttpWebRequest.Create(HttpUrl), HttpWebRequest)
        Catch ex As Exception
            PSDebug.ExitMethod()

            Return StatusCode.WebRequestError
        End Try

        http.Method = "POST"
        http.ContentType = HTTP_CONTENT_TYPE

        Dim oParams As New NewsEndPointSendParams
        ' Text fields are HTML-encoded before serializing; for example a "<" in the body is sent
        ' as "&lt;". Attachment names and the category are sent unchanged.
        oParams.abstract = System.Net.WebUtility.HtmlEncode(_StoryParams.Abstract)
        oParams.body = System.Net.WebUtility.HtmlEncode(_StoryParams.Body)
        oParams.category = _StoryParams.Category
        oParams.pass = HTTPPassword
        oParams.title = System.Net.WebUtility.HtmlEncode(_StoryParams.Title)
        oParams.audio = _StoryParams.AudioDestinationFilename
        ' This is Nothing when there is no image file, and CreateAttachmentFilenames resets it for
        ' each Send.
        oParams.image = _StoryParams.ImageDestinationFilename

        Dim http_response As HttpWebResponse = Nothing
        'Send
        Try
            Dim writer As New System.Runtime.Serialization.Json.DataContractJsonSerializer(oParams.GetType)
            Using RequestStream As Stream = http.GetRequestStream()
                writer.WriteObject(RequestStream, oParams)
            End Using

            'Get response
            http_response = CType(http.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            ' A WebException with a server reply carries that reply, and _LastError becomes its
            ' numeric code and description, for example "404 Not Found". Other exceptions leave
            ' _LastError unchanged.
            http_response = TryCast(TryCast(ex, WebException)?.Response, HttpWebResponse)
            If http_response IsNot Nothing Then
                _LastError = CType(http_response.StatusCode, String) & " " & http_response.StatusDescription
            End If

            PSDebug.ExitMethod()
            Return StatusCode.WebRequestError
        End Try

        ' Only the act of getting the response counts as success. Its body is not read, and errors
        ' while closing it are ignored.
        Try
            http_response.Close()
        Catch ex As Exception
            'Do nothing
        End Try

        PSDebug.ExitMethod()

        _LastError = ""
        Return StatusCode.Ok
    End Function

    ''' <summary>
    ''' Runs before Publish so that the JSON can name the files the uploads will create. Image and
    ''' audio destination names both use index 1.
    ''' </summary>
    Private Function CreateAttachmentFilenames() As Boolean
        'Ensure both attachment filenames have been created

        If My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
            _StoryParams.AudioDestinationFilename = GetDestinationAudioFilename(_StoryParams.AudioLocalPath, _StoryParams.ID, 1)
        End If

        If My.Computer.FileSystem.FileExists(_StoryParams.ImageLocalPath) Then
            _StoryParams.ImageDestinationFilename = GetDestinationFilename(_StoryParams.ImageLocalPath, _StoryParams.ID, 1)
        Else
            ' Clearing the name stops an image name from a previous story being sent when this
            ' story has no image.
            _StoryParams.ImageDestinationFilename = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Names the remote image as story ID, a dash, the index, and the source extension; for example
    ''' story 42, index 1 and "photo.JPG" give "42-1.JPG". Returns "" when the source file is
    ''' missing.
    ''' </summary>
    Private Function GetDestinationFilename(ByRef sFilePath As String, ByRef StoryID As Integer, ByRef Index As Integer) As String
        'Returns a filename that the FTP manager can use to store an attachment
        'Returns empty string if an error occurs

        Dim sFilename As String = ""

        If System.IO.File.Exists(sFilePath) Then
            sFilename = StoryID.ToString
            sFilename += "-" & Index
            'MUST remain unique because otherwise attachments get overwritten
            'Attachemnts have same SourceType so check is OK but same date should not be a problem
            sFilename += System.IO.Path.GetExtension(sFilePath)
        End If

        Return sFilename

    End Function

    ''' <summary>
    ''' Like GetDestinationFilename, but the extension comes from the encoding format instead of the
    ''' source file, so "clip.wav" for story 42 becomes "42-1.mp3" under MP3.
    ''' </summary>
    Private Function GetDestinationAudioFilename(ByRef sFilePath As String, ByRef StoryID As Integer, ByRef Index As Integer) As String
        'Returns a filename that the FTP manager can use to store an attachment
        'Returns empty string if an error occurs

        Dim sFilename As String = ""

        If System.IO.File.Exists(sFilePath) Then
            sFilename = StoryID.ToString
            sFilename += "-" & Index
            'MUST remain unique because otherwise attachments get overwritten
            'Attachemnts have same SourceType so check is OK but same date should not be a problem
            sFilename += GetAudioFileExtension(_AudioFormat)
        End If

        Return sFilename

    End Function

    ''' <summary>
    ''' Converts the source file into the temporary folder using the configured format, frequency
    ''' and bit rate, raising progress as blocks are copied, then writes the Encoder* properties
    ''' into it as metadata. Returns EncoderError for an unsupported format or when the output file
    ''' cannot be created, ConversionError for any other failure, and Ok otherwise.
    ''' </summary>
    Private Function EncodeAudioFile(ByVal filepath As String) As StatusCode
        'Encodes and compresses a .wav audio file to MP3 / WMA ready for uploading

        Dim pRtn As StatusCode = StatusCode.Ok

        'Load and convert the file using Progress Sento
        Dim afr As PSqAUDIOFILE2Lib.AudioFile2 = Nothing
        Dim afw As PSqAUDIOFILE2Lib.AudioFile2 = Nothing
        Dim iChannels As PSqAUDIOFILE2Lib.ChannelsConstants
        Dim sTempFilePath As String
        Dim drawL As Array
        Dim nBytesRead As Long = 0

        RaiseEvent AudioEncodingStarted(Me, EventArgs.Empty)

        PSDebug.EnterMethod("Encoding audio file (" & filepath & ")")
        Try
            afr = New PSqAUDIOFILE2Lib.AudioFile2
            afw = New PSqAUDIOFILE2Lib.AudioFile2

            'Filename
            sTempFilePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & _
                System.Text.RegularExpressions.Regex.Replace(Path.GetFileName(filepath), ".wav", GetAudioFileExtension(_AudioFormat), Text.RegularExpressions.RegexOptions.IgnoreCase)

            'Open source file
            afr.OpenFile(filepath, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)

            ' The output keeps the source's channel count.
            iChannels = afr.nChannels

            'Destination format
            Select Case _AudioFormat
                Case PSqAUDIOFILE2Lib.FormatTypeConstants.WAV 'WAV
                    afw.SetFormatPCM(_AudioFrequency, iChannels, _AudioBitRate)
                Case PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                    Dim lameFormat As New PSqAUDIOFILE2Lib.AudioFile2LameEnc
                    lameFormat.Bitrate = _AudioBitRate
                    lameFormat.Channels = iChannels
                    lameFormat.Frequency = _AudioFrequency
                    afw.SetFormatMP3Ex(lameFormat)

                    'NOTE MP3 only be monaural when written with this object, therefore introduce none stereo MP3 created with LAME at a future date
                Case Else
                    ' Only WAV and MP3 are handled. The Finally block below still runs on this
                    ' return and closes the file already opened for reading.
                    RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)
                    Return StatusCode.EncoderError
            End Select
            'Destination array
            afw.SetFormatArray(_AudioFrequency, iChannels)

            'Destination file
            Try
                ' The output format was set above and must be in place before the file is created.
                afw.CreateFile(sTempFilePath, _AudioFormat)
            Catch axrr As Exception
                RaiseEvent UIMessage(Me, New MessageEventArgs("Error creating temporary audio file (" & filepath & ") : " & axrr.Message))

                PSDebug.ExitMethod("Error creating temporary audio file (" & filepath & ")" & axrr.Message)

                RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)

                Return StatusCode.EncoderError
            End Try
            afw.SetFormatArray(_AudioFrequency, iChannels)

            'Encode
            Dim nFilesize As Long = My.Computer.FileSystem.GetFileInfo(filepath).Length
            nBytesRead = 0
            Dim xPercent As Double
            PSDebug.Append("Converting file")
            drawL = afr.ReadFile(afr.Frequency)
            Do While drawL.Length > 0
                afw.WriteFile(drawL)

                ' Bytes are estimated as samples times BytesPerSample and compared with the whole
                ' source file length; for example 44100 samples at 16 bits count as 88200 bytes.
                nBytesRead = nBytesRead + (drawL.Length * (CType(afr.BitsPerSample, Int32) / 8))
                xPercent = (nBytesRead / nFilesize) * 100
                RaiseEvent AudioEncodingProgress(Me, New ProgressChangedEventArgs(xPercent, Nothing))

                drawL = afr.ReadFile(afr.Frequency)
            Loop
            afr.CloseFile()
            afw.CloseFile()

            'And finally
            'Mark file for deletion
            _TempFiles.Add(sTempFilePath)

            'Add metadata for Encoder to insert into the .WMA filename
            PSDebug.Append("Writing file metadata")
            ' Runs after both files are closed. The temporary path is listed in _TempFiles only
            ' once the conversion has finished. A failure here still returns ConversionError, so
            ' Send will not upload the file.
            Dim WMAFileInformation As New PSqWMAFILE2Lib.WMAFileInformation2
            WMAFileInformation.infoArtist = EncoderAuthor
            WMAFileInformation.infoCopyright = EncoderCopyright
            WMAFileInformation.infoComments = EncoderDescription
            WMAFileInformation.infoTitle = EncoderTitle
            WMAFileInformation.SetAudioInformation(sTempFilePath)

        Catch ex As Exception
            ' Any failure in the steps above lands here, so the return becomes ConversionError and
            ' the audio is not uploaded.
            pRtn = StatusCode.ConversionError
            RaiseEvent UIMessage(Me, New MessageEventArgs("Encoding error on (" & filepath & ") : " & ex.Message))
            PSDebug.Append("Error encoding audio file : " & ex.Message)
        Finally
            'Ensure closed
            Try
                ' CloseFile runs again here even after the normal close. Any exception from it is
                ' swallowed, including one from an object that was never created.
                afr.CloseFile()
                afw.CloseFile()
            Catch cx As Exception

            End Try
        End Try

        PSDebug.ExitMethod()

        RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)

        Return pRtn
    End Function

    ''' <summary>
    ''' Returns "" for any format other than WAV or MP3, which leaves destination and temporary
    ''' names without that extension.
    ''' </summary>
    Private Function GetAudioFileExtension(ByRef fmt As PSqAUDIOFILE2Lib.FormatTypeConstants) As String
        'Returns the correct file extension for the given audio format code

        Select Case fmt
            Case PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                Return ".wav"
            Case PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                Return ".mp3"
        End Select
        Return ""
    End Function
#End Region

#Region "Interface"
    ''' <summary>
    ''' Stores the path only if the file exists. Otherwise it returns False and keeps any path
    ''' stored earlier.
    ''' </summary>
    Public Function AddAudio(ByVal filepath As String) As Boolean

        PSDebug.EnterMethod()

        Dim bOK As Boolean = False
        If My.Computer.FileSystem.FileExists(filepath) Then
            _StoryParams.AudioLocalPath = filepath
            bOK = True
        End If

        PSDebug.ExitMethod()

        Return bOK
    End Function

    ''' <summary>
    ''' Has no declared return type, so the Boolean is returned as Object. ReadNewsStory overwrites
    ''' ImageLocalPath, so call this after it for the image to take effect.
    ''' </summary>
    Public Function AddImage(ByVal filepath As String)

        PSDebug.EnterMethod()

        Dim bOK As Boolean = False
        If My.Computer.FileSystem.FileExists(filepath) Then
            _StoryParams.ImageLocalPath = filepath
            bOK = True
        End If

        PSDebug.ExitMethod()

        Return bOK
    End Function
#End Region

    ''' <summary>
    ''' The setter splits the value on ";" and drops parts that begin with Provider= or
    ''' DataTypeCompatibility=, ignoring case. Each kept part is appended to what _ConnStr already
    ''' holds, followed by a semicolon. For example, "Provider=SQLOLEDB;Data Source=srv" adds "Data
    ''' Source=srv;".
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _ConnStr
        End Get
        Set(ByVal value As String)
            Dim arr() As String = Split(value, ";")
            Dim i As Integer
            'Strip out unwanted values - OLDB specific and not recognised by SQL but allow any password
            For i = 0 To arr.GetUpperBound(0)
                If arr(i).ToLower.StartsWith("datatypecompatibility=") Then
                ElseIf arr(i).ToLower.StartsWith("provider=") Then

                Else
                    _ConnStr = _ConnStr & arr(i) & ";"
                End If
            Next
        End Set
    End Property

    Public Property Database() As String
        Get
            Return _Database
        End Get
        Set(ByVal value As String)
            _Database = value
        End Set
    End Property

    ''' <summary>
    ''' Stored straight in _StoryParams, so it is sent as the JSON category on the next Publish.
    ''' </summary>
    Public Property CategoryID() As Int32
        Get
            Return _StoryParams.Category
        End Get
        Set(ByVal value As Int32)
            _StoryParams.Category = value
        End Set
    End Property

    ''' <summary>
    ''' Root folder for stored attachments. GetAttachmentFullPath looks under its StoryFiles
    ''' subfolder.
    ''' </summary>
    Public Property DataLocation() As String
        Get
            Return _DataLocation
        End Get
        Set(ByVal value As String)
            _DataLocation = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is UInt16, so the Integer setter fails on values outside 0 to 65535, and
    ''' the same applies to AudioFrequency.
    ''' </summary>
    Public Property AudioBitRate() As Integer
        Get
            Return _AudioBitRate
        End Get
        Set(ByVal value As Integer)
            _AudioBitRate = value
        End Set
    End Property
    Public Property AudioFrequency() As Integer
        Get
            Return _AudioFrequency
        End Get
        Set(ByVal value As Integer)
            _AudioFrequency = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the format between Send calls changes the extension used for the temporary and
    ''' destination audio names, and only WAV and MP3 can be encoded.
    ''' </summary>
    Public Property AudioFormat() As PSqAUDIOFILE2Lib.FormatTypeConstants
        Get
            Return _AudioFormat
        End Get
        Set(ByVal value As PSqAUDIOFILE2Lib.FormatTypeConstants)
            _AudioFormat = value
        End Set
    End Property

End Class

End Namespace
