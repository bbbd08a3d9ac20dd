' Runs as a command-line-driven publishing form. Load reads a profile, story ID, database and
' optional audio path from the arguments, looks up the profile's data folder and SQL connection
' under HKEY_LOCAL_MACHINE, and fills the category list from an INI file in that folder. Clicking
' Send copies INI settings onto the GardaLinNewsEndpoint, reads the story, attaches audio if
' present, and queues the endpoint's Send on a thread-pool thread. Endpoint events can therefore
' arrive off the UI thread, so every handler reaches controls through Me.Invoke. _IsBusy is set
' before publishing and cleared by PublishingCompleted, or when the story read fails, and it
' blocks closing the form in between.
Namespace LorsaNor
Public Class frmMain

    ''' <summary>
    ''' The file name is resolved against _MyriadDataLocation, which Load builds as the profile's
    ''' Data folder plus "News\". Both the category load and GetINISetting open it from there.
    ''' </summary>
    Private Const INI_FILE As String = "CMSPublish.ini"

    ''' <summary>
    ''' True from the Send click until PublishingCompleted runs, or until ReadNewsStory returns a
    ''' status other than Ok. FormClosing reads it to refuse closing.
    ''' </summary>
    Private _IsBusy As Boolean
    Private _PsqProfileName As String = ""
    Private _StoryId As String = ""
    Private _Database As String = ""
    Private _AudioIn As String = ""
    Private _MyriadDataLocation As String = ""
    Private _Connect As String = ""
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this single instance. The same instance is
    ''' reconfigured for every send.
    ''' </summary>
    Private WithEvents _Endpoint As New GardaLinNewsEndpoint

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Cancelling here stops the window closing while a publish is in progress, whether the
        ' close comes from the title bar or from cmdCancel.
        If _IsBusy Then e.Cancel = True

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim args As ObjectModel.ReadOnlyCollection(Of String)
        args = My.Application.CommandLineArgs
        Dim ProfileFound As Boolean = False
        Dim StoryFound As Boolean = False
        Dim DBFound As Boolean = False
        Dim DebugFound As Boolean = False
        Dim strCommandLine As String = ""
        txtInfo.Text &= vbCrLf

        ' Switches are matched by upper-cased prefix, and the value is everything after the first
        ' "=", so "/profile=a=b" gives "a=b". A repeated switch overwrites the earlier value.
        ' Unrecognised arguments are ignored, but they still go into the logged command line.
        For Each arg As String In args
            If arg.ToUpper.StartsWith("/PROFILE=") Then
                _PsqProfileName = arg.Substring(arg.IndexOf("=") + 1)
            ElseIf arg.ToUpper.StartsWith("/STORYID=") Then
                _StoryId = arg.Substring(arg.IndexOf("=") + 1)
            ElseIf arg.ToUpper.StartsWith("/DATABASE=") Then
                _Database = arg.Substring(arg.IndexOf("=") + 1)
            ElseIf arg.ToUpper.StartsWith("/AUDIO=") Then
                _AudioIn = arg.Substring(arg.IndexOf("=") + 1)
                _AudioIn = _AudioIn.Replace("""", "")
            ElseIf arg.ToUpper = "/DEBUG" Then
                DebugFound = True
            End If
            ' This collects the whole command line, space-separated, for the debug entry log.
            strCommandLine &= arg & " "
        Next

        ' Surrounding quotes may survive in a value, for example /STORYID="42", so they are
        ' stripped before validation.
        _PsqProfileName = _PsqProfileName.Replace("""", "")
        _StoryId = _StoryId.Replace("""", "")
        _Database = _Database.Replace("""", "")
        _AudioIn = _AudioIn.Replace("""", "")

        Dim strMessage As String = ""
        ' Debug output is configured from the /DEBUG flag before any other PSDebug call in this
        ' form.
        PSDebug.InitDebug(strMessage, DebugFound)

        PSDebug.EnterMethod(strCommandLine)

        ' IsNumeric("") is False, so a missing /STORYID fails here the same way as a non-numeric
        ' one.
        StoryFound = IsNumeric(_StoryId)
        ProfileFound = _PsqProfileName.Length > 0
        DBFound = _Database.Length > 0

        ' All three values are required. The application exits without showing any message box,
        ' and the reason goes only to the debug log.
        If (Not ProfileFound) Or (Not DBFound) Or (Not StoryFound) Then

            strMessage = "Closing application, missing Database (" & _Database & "), Profile (" & _PsqProfileName & ") or Story ID(" & _StoryId & ")"
            PSDebug.ExitMethod(strMessage)
            System.Windows.Forms.Application.Exit()
            Exit Sub

        End If

        ' Read profile file locations

        Dim strLocation As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & _PsqProfileName & "\FileLocations"
        ' The registry path embeds the profile name, so an unknown profile leaves ThisKey as
        ' Nothing and closes the application.
        Dim ThisKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strLocation)

        If (ThisKey Is Nothing) Then

            strMessage = "Closing application - File Locations not found"
            PSDebug.ExitMethod(strMessage)
            System.Windows.Forms.Application.Exit()
            Exit Sub

        End If

        _MyriadDataLocation = CStr(ThisKey.GetValue("Data"))

        ' The trailing separator is normalised so that "D:\Data" and "D:\Data\" both become
        ' "D:\Data\News\".
        If Not (_MyriadDataLocation.EndsWith("\")) Then _MyriadDataLocation &= "\"
        _MyriadDataLocation &= "News\"
        _Connect = CStr(ThisKey.GetValue("SQLServerConnection"))

        ' Read categories

        strMessage = "Reading categories"
        PSDebug.Append(strMessage, DebugMode.Normal, DebugIndent.None)

        ' ReadSection returns the raw lines of the CMSCATEGORIES section, and each line is split
        ' into a category name and ID below.
        Dim iniCMSPublish As New INIFile(_MyriadDataLocation & INI_FILE)
        Dim strSectionNames() As String = iniCMSPublish.ReadSection("CMSCATEGORIES")
        Dim cmbItems As New ObjectModel.Collection(Of ComboItem)

        ' From here until On Error GoTo 0, any error while building or binding the list is
        ' skipped, and execution carries on with the next statement.
        On Error Resume Next

        strMessage = "Reading categories"
        PSDebug.Append(strMessage, DebugMode.Normal, DebugIndent.None)
        ' The placeholder has value -1, which cmdSend_Click checks for to force a real choice.
        cmbItems.Add(New ComboItem("<Select Category>", -1))
        For i As Integer = 0 To strSectionNames.GetUpperBound(0)
            ' Each line is split at its first "=": "Sport=7" gives the name "Sport" and the value
            ' "7". Lines without "=" are skipped.
            If strSectionNames(i).Contains("=") Then cmbItems.Add(New ComboItem(strSectionNames(i).Substring(0, strSectionNames(i).IndexOf("=")), strSectionNames(i).Substring(strSectionNames(i).IndexOf("=") + 1)))
        Next
        cboCategory.DataSource = cmbItems
        cboCategory.DisplayMember = "Name"
        cboCategory.ValueMember = "Value"

        On Error GoTo 0
        ' Starting on the placeholder means the user must pick a category before Send will
        ' proceed.
        cboCategory.SelectedIndex = 0
        PSDebug.ExitMethod()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Me.Close()

    End Sub

    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSend.Click

        PSDebug.EnterMethod()

        ' The placeholder's value is -1, so this catches the case where no category was chosen.
        If cboCategory.SelectedValue = -1 Then
            MsgBox("Please select a category.", MsgBoxStyle.Exclamation)
            cboCategory.Focus()
            PSDebug.ExitMethod()
            Exit Sub
        End If

        ' The log is cleared so that each send shows only its own messages.
        txtInfo.Text = ""
        SetMessage("Starting to publish")
        ' Set before any work starts so that FormClosing refuses to close during the read and the
        ' queued send.
        _IsBusy = True

        With _Endpoint

            ' Every setting is re-read from the INI file on each click, so edits made between
            ' sends take effect without a restart.
            .ConnectionString = _Connect
            .Database = _Database
            .DataLocation = _MyriadDataLocation
            .CategoryID = CInt(cboCategory.SelectedValue)

            .TitleField = GetINISetting("FieldMappings", "TitleField")
            .AbstractField = GetINISetting("FieldMappings", "AbstractField")
            .BodyField = GetINISetting("FieldMappings", "BodyField")

            ' Missing field mappings are only reported. Publishing continues with the empty
            ' values.
            If .TitleField.Trim.Length = 0 Then SetMessage("AppSetting TitleField not specified.")
            If .AbstractField.Trim.Length = 0 Then SetMessage("AppSetting AuthorField not specified.")
            If .BodyField.Trim.Length = 0 Then SetMessage("AppSetting BodyField not specified.")

            .FtpImageUrl = GetINISetting("RemoteLocations", "FTPImageURL")
            .FtpAudioUrl = GetINISetting("RemoteLocations", "FTPAudioURL")
            .HttpUrl = GetINISetting("RemoteLocations", "WebURL")

            .FTPUsername = GetINISetting("RemoteLocations", "FTPUsername")
            .FTPPassword = GetINISetting("RemoteLocations", "FTPPassword")
            .HTTPPassword = GetINISetting("RemoteLocations", "HTTPPassword")

            .EncoderAuthor = GetINISetting("Audio", "EncoderAuthor")
            .EncoderCopyright = GetINISetting("Audio", "EncoderCopyright")
            .EncoderDescription = GetINISetting("Audio", "EncoderDescription")
            .EncoderTitle = GetINISetting("Audio", "EncoderTitle")
            ' Val reads a leading number and gives 0 for empty or non-numeric text: "128k" gives
            ' 128, and "" gives 0.
            .AudioBitRate = Val(GetINISetting("Audio", "Bitrate"))
            .AudioFrequency = Val(GetINISetting("Audio", "Frequency"))

            ' Trimming and upper-casing let " mp3" match MP3. Any other value, including empty,
            ' leaves AudioFormat unchanged, and the send still goes ahead.
            Dim strFormat As String = GetINISetting("Audio", "Format").Trim.ToUpper

            Select Case strFormat
                Case "WAV" : .AudioFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
                Case "MP3" : .AudioFormat = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
                Case Else : SetMessage("Audio format " & strFormat & " is not supported.")
            End Select

            PSDebug.Append("Reading news story", DebugMode.Normal, DebugIndent.None)

            ' If the story cannot be read, nothing is queued and PublishingCompleted will not fire
            ' from this click, so _IsBusy is cleared here.
            If .ReadNewsStory(CInt(Val(_StoryId))) = GardaLinNewsEndpoint.StatusCode.Ok Then

                ' An empty audio path is skipped silently. A non-empty path that does not exist is
                ' reported, and the send continues without audio.
                If My.Computer.FileSystem.FileExists(_AudioIn) Then
                    .AddAudio(_AudioIn)
                ElseIf _AudioIn.Trim.Length > 0 Then
                    SetMessage("Audio file (" & _AudioIn & ") not found.")
                End If

                ' Send runs on a thread-pool thread so the form stays responsive. This method
                ' returns at once, so its ExitMethod is logged before publishing finishes.
                System.Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(Sub() .Send()))

            Else
                _IsBusy = False
            End If

        End With

        PSDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Opens the INI file afresh on each call and returns "" for a missing section or key, which
    ''' the callers treat as "not specified".
    ''' </summary>
    Private Function GetINISetting(ByRef SectionName As String, ByRef SettingName As String) As String

        Dim objINIFile As New INIFile(_MyriadDataLocation & INI_FILE)
        Return objINIFile.ReadString(SectionName, SettingName, "")

    End Function

    ''' <summary>
    ''' Me.Invoke runs the update on the UI thread and blocks the calling thread until it is done.
    ''' Each message gets "..." and a line break, and the caret moves to the end so the newest line
    ''' stays in view.
    ''' </summary>
    Private Sub SetMessage(ByVal strMessage As String)
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      txtInfo.Text = txtInfo.Text & strMessage & "..." & vbCrLf
                                                      txtInfo.SelectionStart = txtInfo.Text.Length
                                                      txtInfo.ScrollToCaret()
                                                      txtInfo.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Audio encoding and audio upload share one label and one progress bar, so finishing either
    ''' phase hides them.
    ''' </summary>
    Private Sub _Endpoint_AudioEncodingCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.AudioEncodingCompleted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadAudio.Visible = False
                                                      pbUploadAudio.Visible = False
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Values outside the bar's Minimum..Maximum are dropped, because setting ProgressBar.Value out
    ''' of range throws. With a range of 0..100, a report of 150 is ignored.
    ''' </summary>
    Private Sub _Endpoint_AudioEncodingProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _Endpoint.AudioEncodingProgress
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      If e.ProgressPercentage >= pbUploadAudio.Minimum AndAlso e.ProgressPercentage <= pbUploadAudio.Maximum Then
                                                          pbUploadAudio.Value = e.ProgressPercentage
                                                          pbUploadAudio.Refresh()
                                                      End If
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' The bar is reset to 0 because it may still hold the last value from an earlier phase or
    ''' send.
    ''' </summary>
    Private Sub _Endpoint_AudioEncodingStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.AudioEncodingStarted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadAudio.Text = "Encoding audio..."
                                                      lblUploadAudio.Visible = True
                                                      pbUploadAudio.Value = 0
                                                      pbUploadAudio.Visible = True
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Hides the shared audio controls once the upload phase ends.
    ''' </summary>
    Private Sub _Endpoint_AudioUploadCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.AudioUploadCompleted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadAudio.Visible = False
                                                      pbUploadAudio.Visible = False
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Uses the same range guard as encoding progress, on the shared audio bar.
    ''' </summary>
    Private Sub _Endpoint_AudioUploadProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _Endpoint.AudioUploadProgress
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      If e.ProgressPercentage >= pbUploadAudio.Minimum AndAlso e.ProgressPercentage <= pbUploadAudio.Maximum Then
                                                          pbUploadAudio.Value = e.ProgressPercentage
                                                          pbUploadAudio.Refresh()
                                                      End If
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Switches the shared audio label to the upload phase and restarts the bar from 0.
    ''' </summary>
    Private Sub _Endpoint_AudioUploadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.AudioUploadStarted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadAudio.Text = "Uploading audio..."
                                                      lblUploadAudio.Visible = True
                                                      pbUploadAudio.Value = 0
                                                      pbUploadAudio.Visible = True
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Hides the image progress controls when the image upload finishes.
    ''' </summary>
    Private Sub _Endpoint_ImageUploadCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.ImageUploadCompleted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadImage.Visible = False
                                                      pbUploadImage.Visible = False
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Out-of-range percentages are ignored, so setting Value cannot throw.
    ''' </summary>
    Private Sub _Endpoint_ImageUploadProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _Endpoint.ImageUploadProgress
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      If e.ProgressPercentage >= pbUploadImage.Minimum AndAlso e.ProgressPercentage <= pbUploadImage.Maximum Then
                                                          pbUploadImage.Value = e.ProgressPercentage
                                                          pbUploadImage.Refresh()
                                                      End If
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' The image bar restarts from 0 for each upload.
    ''' </summary>
    Private Sub _Endpoint_ImageUploadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.ImageUploadStarted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      lblUploadImage.Visible = True
                                                      pbUploadImage.Value = 0
                                                      pbUploadImage.Visible = True
                                                      Me.Refresh()
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' The buttons are re-enabled and _IsBusy is cleared together on the UI thread, which allows
    ''' closing and another send.
    ''' </summary>
    Private Sub _Endpoint_PublishingCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.PublishingCompleted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      cmdSend.Enabled = True
                                                      cmdCancel.Enabled = True
                                                      _IsBusy = False
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Disabling both buttons prevents a second send or a close through Cancel while publishing
    ''' runs.
    ''' </summary>
    Private Sub _Endpoint_PublishingStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Endpoint.PublishingStarted
        Me.Invoke(New Windows.Forms.MethodInvoker(Sub()
                                                      cmdSend.Enabled = False
                                                      cmdCancel.Enabled = False
                                                  End Sub))
    End Sub

    ''' <summary>
    ''' Routes endpoint text through SetMessage, which already marshals to the UI thread.
    ''' </summary>
    Private Sub _Endpoint_UIMessage(ByVal sender As Object, ByVal e As GardaLinNewsEndpoint.MessageEventArgs) Handles _Endpoint.UIMessage
        SetMessage(e._Message)
    End Sub

End Class
End Namespace
