Imports System.IO
Imports System.Threading
Imports Microsoft.Win32


''' <summary>
''' Shared logger state for the whole process. Append writes nothing until InitDebug has turned
''' debugging on.
''' </summary>
Public Class PSDebug

    Private Const INDENT_SIZE As Integer = 4 'The number of spaces to indent a new level--set this to 3 or 4.
    Private Shared mCustomFilePart As String 'The custom part for the debug file's filename in <logpath>\<appname>.<CustomFilePart>.<date>.log 
    Private Shared mFilePath As New System.Text.StringBuilder("")
    Private Shared mIndentLevel As Long = 0
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _DebugMode As DebugMode = DebugMode.Off

    Public Shared Sub InitDebug(ByRef CustomFilePart As String,
                                Optional ByRef bCommandLineDebug As Boolean = False)

        '-- Grabbing and dealing with the Registry
        Dim sDefaultPath As String
        Dim sPath As String = ""

        mFilePath = New System.Text.StringBuilder("")
        ' With WINDIR set to "C:\Windows", the default folder is "C:\DebugFiles".
        sDefaultPath = Left(Environment.GetEnvironmentVariable("WINDIR"), 2) & "\" & "DebugFiles"

        'The registry key HKLM\SOFTWARE\PrinoVik was setup by the installer (.msi file)
        Using key As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\PrinoVik")
            ' The command-line flag overrides the registry and forces Normal mode.
            If bCommandLineDebug = True Then
                _DebugMode = DebugMode.Normal
                _DebugEnabled = True
            Else

                If key IsNot Nothing Then

                    'Windows 7 and 10 support values of DebugMode(0, 1, 2, 3. Add more modes as necessary)
                    _DebugMode = CType(Val(key.GetValue("DebugMode", 0)), DebugMode)
                    ' Any positive mode turns logging on.
                    _DebugEnabled = (_DebugMode > DebugMode.Off)
                End If

            End If

            If _DebugEnabled = True Then

                If key IsNot Nothing Then

                    'Get the user's part of the folder path, can be preset at installation
                    sPath = key.GetValue("DebugPath", "")
                    If String.IsNullOrEmpty(sPath) = True Then
                        sPath = sDefaultPath
                    End If
                Else
                    sPath = sDefaultPath
                End If

                mFilePath.Append(sPath)

                ' The trailing backslash makes the assembly name appended below a file name inside
                ' the folder, so "D:\Logs" becomes "D:\Logs\".
                If mFilePath.ToString.EndsWith("\") = False Then
                    mFilePath.Append("\")
                End If

            End If

            'ATTEMPT TO CREATE LOG DIRECTORY IF IT DOES NOT EXIST AND DEBUGGING IS ON
            If _DebugMode > DebugMode.Off Then
                If Directory.Exists(mFilePath.ToString) = False Then
                    Try
                        Directory.CreateDirectory(mFilePath.ToString)
                    Catch ex As Exception
                        ' If the folder cannot be created, logging stays off for the session
                        ' instead of failing on every write.
                        _DebugMode = DebugMode.Off
                        _DebugEnabled = False
                    End Try

                End If
            End If

            mCustomFilePart = CustomFilePart

            If _DebugEnabled = True Then
                Dim sDefaultAssemblyName As String = ""
                With mFilePath
                    'Nested TRY/CATCH blocks are used so the code runs on Windows XP/2000
                    Try
                        ' If both lookups fail, the name stays empty and the log file name starts
                        ' with the dot.
                        Dim AppObj As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase
                        sDefaultAssemblyName = AppObj.Info.AssemblyName
                    Catch ex As Exception

                        Try
                            sDefaultAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name

                        Catch ex2 As Exception

                        End Try

                    End Try
                    ' mFilePath now holds the folder plus the assembly name, e.g.
                    ' "C:\DebugFiles\MyTool". Append adds the rest.
                    .Append(sDefaultAssemblyName)
                End With

            End If

            If key IsNot Nothing Then
                key.Close()
            End If

        End Using

        '-- Now we have our baseline part of our filepath to our debug log.

    End Sub

    Public Shared Sub Append(ByRef Message As String,
                        Optional ByVal Mode As DebugMode = DebugMode.Normal,
                        Optional ByVal Indent As DebugIndent = DebugIndent.None)

        'Do not even try if debugging is disabled OR the mode passed in is higher than the setting in the registry
        If _DebugEnabled = False Or _DebugMode = DebugMode.Off Then
            Exit Sub
        ElseIf Mode > _DebugMode Then
            Exit Sub
        End If

        ' Line layout: time, working set (width 10), paged memory (width 10), thread count (width
        ' 4), indent, message.
        Dim lines As New System.Text.StringBuilder(Now.ToString("HH:mm:ss.fff"))
        Dim proc As Process = Process.GetCurrentProcess()

        'Indent the message if called for
        Select Case Indent
            Case DebugIndent.None
            Case DebugIndent.Indent
            Case DebugIndent.Outdent
                ' Outdent takes effect before writing, so an Exit line lines up with its Enter
                ' line. Indent takes effect after writing.
                ' The level is lowered only from the value just read, so two threads leaving at
                ' level 1 cannot take it below 0.
                Dim level As Long
                Do
                    level = Interlocked.Read(mIndentLevel)
                Loop While level > 0 AndAlso Interlocked.CompareExchange(mIndentLevel, level - 1, level) <> level
            Case DebugIndent.ResetIndent
                ' A reset line is itself written at level 0.
                Interlocked.Exchange(mIndentLevel, 0)
        End Select

        'The stats written with each line are as follows:
        'proc.WorkingSet64: The working set associated with the process.
        'proc.PagedMemorySize64: Represents how much memory has been used (seems to be the same number as Commit in Task Manager)

        lines.Append(" ")
        lines.Append(proc.WorkingSet64.ToString.PadLeft(10))
        lines.Append(" ")
        lines.Append(proc.PagedMemorySize64.ToString.PadLeft(10))
        lines.Append(proc.Threads.Count.ToString.PadLeft(4))
        lines.Append(" ")
        ' Level 3 gives 12 spaces.
        lines.Append(Space(CInt(mIndentLevel) * INDENT_SIZE))
        lines.Append(Message)
        lines.Append(ControlChars.CrLf)

        ' Path is <folder>\<app>.<part>.yyyyMMdd.log. A blank part is skipped, giving
        ' <app>.yyyyMMdd.log. The local clock at write time picks the daily file.
        Dim FullFilePath As New Text.StringBuilder(mFilePath.ToString)
        With FullFilePath
            If mCustomFilePart.Trim.Length > 0 Then
                .Append(".")
                .Append(mCustomFilePart)
            End If
            .Append(".").Append(Now.ToString("yyyyMMdd")).Append(".log")
        End With

        'Attempt to append to the log file. Eat all exceptions.
        Try
            ' Opens, appends and closes on every call, and creates the file if needed. Errors are
            ' swallowed so logging never throws to the caller.
            System.IO.File.AppendAllText(FullFilePath.ToString, lines.ToString)

        Catch ex As Exception
            'Unlikely enough to be worth coding for.
        End Try

        'Increase the indent level if necessary.
        If Indent = DebugIndent.Indent Then Interlocked.Increment(mIndentLevel)

        'Sanity check the indent level.
        If mIndentLevel > 100 Then mIndentLevel = 0

    End Sub

    Public Overloads Shared Sub EnterMethod()
        If _DebugEnabled = False Then Exit Sub

        ' Frame 1 is the method that called EnterMethod. Module.Name is the module file name, not
        ' the class name.
        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Enter " & callingMethod.Module.Name & "." & callingMethod.Name, DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Public Overloads Shared Sub EnterMethod(ByRef mode As DebugMode)
        If _DebugEnabled = False Then Exit Sub
        ' Checking the mode here skips the stack walk when the message would be filtered anyway.
        If _DebugMode < mode Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Enter " & callingMethod.Module.Name & "." & callingMethod.Name, mode, DebugIndent.Indent)
    End Sub

    Public Overloads Shared Sub EnterMethod(ByRef appendMessage As String)
        If _DebugEnabled = False Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Enter " & callingMethod.Module.Name & "." & callingMethod.Name & " " & appendMessage,
               DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Public Overloads Shared Sub EnterMethod(ByRef mode As DebugMode,
                                            ByRef appendMessage As String)
        If _DebugEnabled = False Then Exit Sub
        If _DebugMode < mode Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Enter " & callingMethod.Module.Name & "." & callingMethod.Name & " " & appendMessage,
               mode, DebugIndent.Indent)
    End Sub

    Public Overloads Shared Sub ExitMethod()
        If _DebugEnabled = False Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Exit " & callingMethod.Module.Name & "." & callingMethod.Name, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Overloads Shared Sub ExitMethod(ByRef mode As DebugMode)
        If _DebugEnabled = False Then Exit Sub
        If _DebugMode < mode Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Exit " & callingMethod.Module.Name & "." & callingMethod.Name, mode, DebugIndent.Outdent)
    End Sub

    Public Overloads Shared Sub ExitMethod(ByRef appendMessage As String)
        If _DebugEnabled = False Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Exit " & callingMethod.Module.Name & "." & callingMethod.Name & " " & appendMessage,
               DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Overloads Shared Sub ExitMethod(ByRef mode As DebugMode,
                                           ByRef appendMessage As String)
        If _DebugEnabled = False Then Exit Sub
        If _DebugMode < mode Then Exit Sub

        Dim callingMethod As Reflection.MethodBase = New StackTrace().GetFrame(1).GetMethod
        Append("Exit " & callingMethod.Module.Name & "." & callingMethod.Name & " " & appendMessage,
               mode, DebugIndent.Outdent)
    End Sub
    ''' <summary>
    ''' Only the exception's Message is used, not its stack trace.
    ''' </summary>
    Public Shared Function ReportError(ByVal prompt As String,
                                       Optional ByVal ex As Exception = Nothing,
                                       Optional ByVal silentMode As Boolean = False) As String

        Dim errorDesc As String
        Dim ret As String

        If ex IsNot Nothing Then
            errorDesc = ex.Message
            ret = ReportError2(prompt, errorDesc, silentMode)
        Else
            ret = ReportError2(prompt, "", silentMode)
        End If

        Return ret

    End Function
    Public Shared Function ReportError2(ByVal prompt As String,
                                        ByVal description As String,
                                        ByVal silentMode As Boolean) As String

        Dim SMsg As String
        prompt = prompt.Trim
        description = description.Trim
        ' True for any non-empty description after trimming.
        If description > "" Then
            SMsg = "There was a problem " & prompt & " and the error's description was reported as : " &
                        vbLf & vbLf & """" & description & """"
        Else
            ' A prompt of "saving the file" gives "There was a problem saving the file".
            SMsg = "There was a problem " & prompt
        End If

        If silentMode = False Then
            MessageBox.Show(SMsg, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End If
        ' The message is logged even in silent mode, so silent errors still reach the log.
        Append(SMsg)
        Return SMsg
    End Function

  
End Class
