Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Writes debug log output to daily log files, optionally echoed to a console window
''' when /LogToConsole is passed on the command line.
''' </summary>
''' <remarks></remarks>
Friend Class ___BRDebug

    Friend Const ENTER_PREFIX As String = "=> "
    Friend Const EXIT_PREFIX As String = "<= "

    Private Const INDENT_SIZE As Integer = 4
    Private Const MAX_INDENT_SPACES As Integer = 25
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3

    Private Shared _CustomFilePart As String = ""
    ''' <summary>
    ''' One counter is shared by every thread, so indentation is process-wide rather than per
    ''' thread. Interleaved enter and exit calls from different threads shift each other's indent.
    ''' </summary>
    Private Shared _IndentLevel As Long = 0
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _DebugMode As DebugMode = DebugMode.Off


    Private Shared ReadOnly _DebugLockObject As New Object
    Private Shared _AppName As String = ""
    Private Shared _FilePath As New StringBuilder("")
    Private Shared _BasePath As String = ""
    Private Shared _Initialising As Boolean = False
    Private Shared _Initialised As Boolean = False
    Private Shared _CommandLineArgs As New List(Of String)
    ''' <summary>
    ''' When /LogToConsole is passed on the command line, this flag will be set to true which 
    ''' causes all debug output to be written via Console.Write() in addition to the debug log file.
    ''' </summary>
    ''' <remarks>Used for Service debugging so that a console window will show debug output
    ''' when the service is started with "/DEBUG /LogToConsole" appended to the end of the ImagePath for the service
    ''' <example>
    ''' ImagePath: "C:\Windows\SysWOW64\GaldeLio.HardwareService.exe" /DEBUG /LogToConsole
    ''' 
    ''' This can be done from a command prompt with the following:
    ''' sc config ServiceName binpath= "C:\Windows\SysWOW64\GaldeLio.HardwareService.exe /DEBUG /LogToConsole"
    ''' </example>
    ''' </remarks>

    Private Shared _IsLoggingToConsole As Boolean = False

    Public Shared Function IsInitialised() As Boolean
        Return _Initialised
    End Function


    Public Shared Property DebugMode() As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(ByVal value As DebugMode)
            _DebugMode = value
            ' The flag is only kept in step through this setter. Assigning _DebugMode directly
            ' would leave DebugEnabled stale.
            _DebugEnabled = (_DebugMode <> DebugMode.Off)
        End Set
    End Property

    Public Shared ReadOnly Property DebugEnabled() As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    <Obsolete("Use DebugFilesBasePath instead")>
    Public Shared ReadOnly Property DebugPath() As String
        Get
            Return System.IO.Path.Combine(_FilePath.ToString, System.IO.Path.DirectorySeparatorChar)
        End Get
    End Property

    ''' <summary>
    ''' Will contain an absolute path with trailing slash, e.g.
    ''' "C:\DebugFiles\"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared ReadOnly Property DebugFilesBasePath() As String
        Get
            Return _BasePath
        End Get
    End Property

    Friend Shared ReadOnly Property IsLoggingToConsole As Boolean
        Get
            Return _IsLoggingToConsole
        End Get
    End Property


    Friend Shared Sub EnableLoggingToConsole()
        _IsLoggingToConsole = True
    End Sub


    ''' <summary>
    ''' Waits up to 60 seconds for debugger attachment when the WAITFORDEBUGGER command line argument is present
    ''' </summary>
    ''' <remarks></remarks>
    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WaitForDebugger()
        ' Calls to this method are only compiled into DEBUG builds. The argument match ignores a
        ' leading slash and case, and polls every 50 ms for up to 60 seconds.
        If _CommandLineArgs Is Nothing Then Exit Sub

        If _CommandLineArgs.Any(Function(s)
                                    If s.StartsWith("/") Then s = Right(s, s.Length - 1)
                                    Dim pass As Boolean = s.ToUpper.Trim = "WAITFORDEBUGGER"
                                    Return pass
                                End Function) Then

            Dim sw As Stopwatch = Stopwatch.StartNew()
            While True
                If Debugger.IsAttached Then
                    Debugger.Break() 'Instructs the debugger to hit a breakpoint
                    Exit While
                Else
                    If sw.ElapsedMilliseconds > 60000 Then Exit While
                    Thread.Sleep(50)
                End If
            End While
        End If
    End Sub


    ''' <summary>
    ''' Initialise debug and read DebugMode settings.
    ''' </summary>
    ''' <param name="commandLineArgs"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitDebug(ByRef commandLineArgs As List(Of String))
        Dim customFilePart As String = ""
        InitDebug(customFilePart, commandLineArgs, DebugMode.Off)
    End Sub

    ''' <summary>
    ''' Initialise debug and read DebugMode settings.
    ''' Set customFilePart to a word which will be added to the debug log filename. 
    ''' e.g. Passing "Service" as the customFilePart will cause your service's
    ''' debug log to be created with a name such as this:
    ''' AppName.Service.20120926.log
    ''' </summary>
    ''' <param name="customFilePart"></param>
    ''' <param name="commandLineArgs"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String))
        InitDebug(customFilePart, commandLineArgs, DebugMode.Off)
    End Sub

    ''' <summary>
    ''' If forceDebugMode is DebugMode.Off then other sources will determine the DebugMode, 
    ''' otherwise settings from the command line args or registry will be ignored.
    ''' </summary>
    ''' <param name="customFilePart"></param>
    ''' <param name="commandLineArgs"></param>
    ''' <param name="forceDebugMode"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), ByVal forceDebugMode As DebugMode)
        InitDebug(customFilePart, commandLineArgs, forceDebugMode, False)
    End Sub


    ''' <summary>
    ''' If forceDebugMode is DebugMode.Off then other sources will determine the DebugMode, 
    ''' otherwise settings from the command line args or registry will be ignored.
    ''' </summary>
    ''' <param name="customFilePart"></param>
    ''' <param name="commandLineArgs"></param>
    ''' <param name="forceDebugMode"></param>
    ''' <param name="forceReInitialise">Force a re-initialisation even if already initialised</param>
    ''' <remarks></remarks>
    Public Shared Sub InitDebug(ByRef customFilePart As String, _
                                ByRef commandLineArgs As List(Of String), _
                                ByVal forceDebugMode As DebugMode, _
                                ByVal forceReInitialise As Boolean)

        ' A call made while an initialisation is in progress, or after one that did not reach the
        ' end, is ignored unless forceReInitialise is set.
        If forceReInitialise OrElse Not (_Initialised OrElse _Initialising) Then
            _Initialising = True
            _CommandLineArgs = commandLineArgs
            _CustomFilePart = If(customFilePart, "")
            _FilePath = New StringBuilder("")
            Dim force_debugmode_to_off As Boolean = False
            Dim process_name As String = String.Empty


            'Read the debug settings from the command line

            If _CommandLineArgs IsNot Nothing Then

                ' Mode switches and /BRPROCESSNAME are only read when no mode is forced, but
                ' /LogToConsole is checked either way. Of DEBUG and DEBUGMAX the last one wins,
                ' while DEBUGOFF overrides both whatever its position.
                If forceDebugMode = DebugMode.Off Then
                    For Each arg As String In _CommandLineArgs
                        Select Case arg.ToUpper
                            Case "DEBUG", "/DEBUG" : forceDebugMode = DebugMode.Normal
                            Case "DEBUGMAX", "/DEBUGMAX" : forceDebugMode = DebugMode.Maximum
                            Case "DEBUGOFF", "/DEBUGOFF" : force_debugmode_to_off = True
                            Case Else
                                'If it starts with "/BRPROCESSNAME=" then strip off this prefix and get the rest of the string
                                'which contains the Windows process name of a component which is part of the Applications that calls this DLL
                                If arg.StartsWith("/BRPROCESSNAME=") Then
                                    ' The prefix itself contains "=", so the index is always
                                    ' found. "/BRPROCESSNAME=Foo" gives "Foo", and an empty value
                                    ' falls back to the current process name below.
                                    Dim index As Integer = arg.IndexOf("=")
                                    If index > -1 Then
                                        process_name = arg.Substring(index + 1)
                                    End If
                                End If
                        End Select
                    Next
                End If

                If _CommandLineArgs.Any(Function(s As String) s.Equals("/LogToConsole", StringComparison.InvariantCultureIgnoreCase)) Then
                    EnableLoggingToConsole()
                End If
            End If


            ' When no source sets a mode, DebugMode keeps whatever value it already had, which
            ' also applies on a forced re-initialisation.
            If force_debugmode_to_off Then
                DebugMode = DebugMode.Off
            ElseIf forceDebugMode <> DebugMode.Off Then
                DebugMode = forceDebugMode
            End If

            Dim debug_path_setting As String = String.Empty

            Try
                Using main_settings_key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio")
                    If main_settings_key IsNot Nothing Then


                        'If DebugMode is not set on the command line (DEBUG,DEBUGMAX,DEBUGOFF) then
                        'read it from the registry (if any exists)

                        If force_debugmode_to_off = False And forceDebugMode = DebugMode.Off Then
                            ' A non-numeric registry value makes CInt throw. The catch below then
                            ' also skips reading DebugPath, so the default folder is used.
                            Dim debug_mode_from_reg_key As DebugMode = CType(CInt(main_settings_key.GetValue("DebugMode", DebugMode.Off)), DebugMode)

                            ' Values of 0 or less leave the mode as it is, values above 10 become
                            ' Maximum, and 1 to 10 are cast as they stand.
                            If debug_mode_from_reg_key > 0 Then
                                If debug_mode_from_reg_key > 10 Then debug_mode_from_reg_key = DebugMode.Maximum
                                DebugMode = debug_mode_from_reg_key
                            End If

                        End If


                        debug_path_setting = main_settings_key.GetValue("DebugPath", "").ToString.Trim
                    End If
                End Using
            Catch ex As Exception
            End Try


            If String.IsNullOrWhiteSpace(debug_path_setting) Then
                'If no Debug Path is specified in the Registry then put Debug Logs into
                'the DebugFiles folder at the root of the Windows drive

                debug_path_setting = System.Environment.GetEnvironmentVariable("WINDIR").Substring(0, 2) & System.IO.Path.DirectorySeparatorChar & "DebugFiles"

            End If

            ' A trailing separator is required because the process folder and file name are
            ' appended directly to this string.
            If Not debug_path_setting.ToString.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                debug_path_setting &= System.IO.Path.DirectorySeparatorChar
            End If

            'Add the Base path into the StringBuilder
            _FilePath.Append(debug_path_setting)
            _BasePath = debug_path_setting


            ' Folders are only created and the startup record only written when logging is on.
            ' With the mode Off, _FilePath holds just the base folder.
            If DebugMode > DebugMode.Off Then
                _AppName = ""

                If String.IsNullOrWhiteSpace(process_name) Then

                    Try

                        'The debug logs of a program are put into a folder named after its process

                        Using p As Process = Process.GetCurrentProcess

                            process_name = p.ProcessName 'Only want the base program name
                            'Visual Studio HOST Console processes have the suffix ".vshost" appended to the end,
                            'so strip it to get the name of the real program

                            If process_name > "" Then
                                Dim VSHOST_SUFFIX As String = ".vshost"
                                If process_name.EndsWith(VSHOST_SUFFIX, StringComparison.InvariantCultureIgnoreCase) Then
                                    process_name = process_name.Remove(process_name.Length - VSHOST_SUFFIX.Length)
                                End If
                                ' Everything except whitespace, word characters, '.', '@' and '-'
                                ' is removed, e.g. "My:App" becomes "MyApp".
                                process_name = SanitiseFilename(process_name, "")
                            End If
                        End Using
                    Catch ex As Exception
                    End Try

                End If

                _AppName = process_name


                If String.IsNullOrWhiteSpace(_AppName) = False Then _FilePath.Append(_AppName & System.IO.Path.DirectorySeparatorChar)


                Dim path_to_try As String = _FilePath.ToString
                Dim path_exists As Boolean = Directory.Exists(path_to_try)
                If path_exists = False Then
                    Try
                        System.IO.Directory.CreateDirectory(path_to_try) 'Directory may now exist
                    Catch ex As Exception
                        ' If the folder cannot be created, logging is turned off, so the startup
                        ' record below is skipped as well.
                        DebugMode = DebugMode.Off
                    End Try
                End If

                Dim ApplicationName As String = String.Empty
                ApplicationName = GetWindowsFormsComponentName()

                If String.IsNullOrWhiteSpace(ApplicationName) Then
                    ApplicationName = "UnknownApplication"
                End If

                _FilePath.Append(ApplicationName)

                'Output to the file that this app is now starting up, showing the command line and computer info etc
                Dim sb_startup As New StringBuilder("Startup: Debug initialised ")

                If _CommandLineArgs IsNot Nothing Then
                    For Each arg As String In _CommandLineArgs
                        sb_startup.Append(String.Format("{0} ", arg))
                    Next
                End If
                sb_startup.AppendLine()
                sb_startup.AppendLine(String.Format("Computer:{0}", Environment.MachineName))
                sb_startup.AppendLine(String.Format("OS Version:{0}", Environment.OSVersion.ToString))

                ' The record spans several lines, and only the first one gets the time and thread
                ' prefix.
                Append(sb_startup.ToString, DebugMode.Normal, DebugIndent.None)
            End If
            _Initialised = True
            _Initialising = False
        End If
    End Sub


    ''' <summary>
    ''' Get Name of the Currently Running Application
    ''' </summary>
    ''' <returns>Name String or an Empty String if not found</returns>
    ''' <remarks>Use this when you are not sure if you are in a Windows Forms context with a valid Assembly</remarks>
    Private Shared Function GetWindowsFormsComponentName() As String

        Dim AssemblyAndProductInfo As String = String.Empty

        Dim applicationBase As New Microsoft.VisualBasic.ApplicationServices.ApplicationBase()
        Return applicationBase.Info.AssemblyName

    End Function


    ''' <summary>
    ''' Reads the Registry setting (if any) and removes debug log files older than that.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Cleanup()
        'If no Registry key or no object value returned for "ExpireDebugsAfterDays", then default to 10.
        'To change number of days that Debug logs are kept, you can add "ExpireDebugsAfterDays" as a REG_DWORD, with the number of days.
        Dim expires As Integer = 10
        Try
            Using reg_key_main As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio", False)
                ' A missing key makes GetValue throw on Nothing. The catch keeps the 10-day
                ' default.
                expires = CInt(reg_key_main.GetValue("ExpireDebugsAfterDays", expires))
            End Using
        Catch ex As Exception
        End Try

        Cleanup(TimeSpan.FromDays(expires))
    End Sub

    ''' <summary>
    ''' Cleanup debug files based on a specific max File age
    ''' </summary>
    ''' <param name="maxDebugFileAge"></param>
    ''' <remarks>Debug .log files in all subdirectories of the base path are checked</remarks>
    Public Shared Sub Cleanup(ByVal maxDebugFileAge As TimeSpan)
        If Not String.IsNullOrWhiteSpace(DebugFilesBasePath) Then
            Try
                ' All subfolders are searched, so every application logging under this base folder
                ' shares the same expiry. Before InitDebug the base path is empty and nothing is
                ' deleted.
                Dim log_file_list As String() = System.IO.Directory.GetFiles(DebugFilesBasePath, "*.log", SearchOption.AllDirectories)

                For Each file_path As String In log_file_list
                    Try
                        Dim i As New System.IO.FileInfo(file_path)
                        ' With 10 days, a file last written 11 days ago is deleted and one written
                        ' 9 days ago is kept. A file that cannot be read or deleted is skipped.
                        If (i.LastWriteTimeUtc + maxDebugFileAge) < Now.ToUniversalTime Then
                            System.IO.File.Delete(file_path)
                            System.Threading.Thread.Sleep(10)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub


    Public Shared Property CustomFilePart() As String
        Get
            Return _CustomFilePart
        End Get
        Set(ByVal Value As String)
            ' Storing Nothing as "" keeps the Trim call in Append from failing on a value set
            ' through this property.
            If Value Is Nothing Then
                _CustomFilePart = ""
            Else
                _CustomFilePart = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Append Exception so that message and partial stack trace is displayed on separate lines
    ''' </summary>
    ''' <param name="ex">An exception object, such a General or Argument Exception</param>
    ''' <remarks></remarks>
    Public Shared Sub AppendException2(ByVal ex As Exception)
        ' Passing the current mode means the message always passes the level filter whenever
        ' logging is on.
        AppendException(DebugMode, ex)
    End Sub

    ''' <summary>
    ''' Append Exception so that message and partial stack trace is displayed on separate lines
    ''' </summary>
    ''' <param name="ex">An exception object, such a General or Argument Exception</param>
    ''' <remarks>The messages and stack traces of up to 3 inner exceptions are appended as well.</remarks>
    Public Shared Sub AppendException(ByVal mode As DebugMode, ByRef ex As Exception)

        If _DebugEnabled = False Or _DebugMode = DebugMode.Off OrElse mode > _DebugMode Then Exit Sub


        If ex IsNot Nothing Then
            Dim current_exception As Exception
            Dim dig_level As Integer = 1
            Dim exception_string As New StringBuilder( _
                String.Format("EXCEPTION: {0}{1}{2}{1}", _
                    ex.Message, _
                    Environment.NewLine, _
                    ex.StackTrace))

            current_exception = ex.InnerException


            ' The outer exception plus at most 3 inner ones are written. After inner exception 3,
            ' dig_level becomes 4 and the loop stops.
            Do While current_exception IsNot Nothing
                exception_string.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}", _
                                                        dig_level, _
                                                        current_exception.Message, _
                                                        Environment.NewLine, _
                                                        current_exception.StackTrace))
                dig_level += 1
                If dig_level > EXCEPTION_DIG_LEVEL Then Exit Do

                current_exception = current_exception.InnerException
            Loop
            Append(exception_string.ToString, mode)
        End If
    End Sub

    Public Shared Sub AppendFormat(ByVal mode As DebugMode, ByRef message As String, ByVal ParamArray args() As Object)
        ' A malformed format string throws here, before Append, so the no-throw rule of Append
        ' does not cover this call.
        Dim formatted_message As String = String.Format(message, args)
        Append(formatted_message, mode)
    End Sub

    ''' <summary>
    ''' Append a message to the debug log. May be filtered if the DebugMode is lower than
    ''' that specified by the current mode argument. Normal debug mode is the default.
    ''' Also adds thread information and an indent according to how deep the call stack 
    ''' has been traced back through _IndentLevel
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Shared Sub Append2(ByVal mode As DebugMode, ByRef message As String)
        Append(message, mode)
    End Sub


    Public Shared Sub Append(ByRef message As String, _
                             Optional ByVal mode As DebugMode = DebugMode.Normal, _
                             Optional ByVal indent As DebugIndent = DebugIndent.None)


        ' A message is written only when its mode is not above the current mode, e.g. a Maximum
        ' message is dropped while the mode is Normal.
        If _DebugEnabled = False Or _DebugMode = DebugMode.Off OrElse mode > _DebugMode Then Exit Sub


        Select Case indent
            Case DebugIndent.Outdent
                ' Outdent is applied before the line is written and Indent only after it, so an
                ' exit line lines up with its matching enter line and only the lines between them
                ' are indented. The read and the decrement are two separate steps, so under
                ' contention the count can dip below zero; the clamp below absorbs that.
                If Interlocked.Read(_IndentLevel) > 0 Then Interlocked.Decrement(_IndentLevel)
            Case DebugIndent.ResetIndent
                Interlocked.Exchange(_IndentLevel, 0)
            Case DebugIndent.None
            Case DebugIndent.Indent
        End Select
        Dim indent_level As Integer = 0
        Try
            indent_level = Convert.ToInt32(_IndentLevel)
        Catch ex As Exception 'This function must NEVER throw an exception as it is the fundamental logging provider
        End Try

        ' Space() rejects a negative length, and this logger must never throw.
        If indent_level < 0 Then indent_level = 0

        'Write to the log file
        'Start logging with just the time HH:mm:ss.fff to save screen area.
        'We can always correlate with the log filename YYYYMMDD to get the date.
        'log one message containing a lot of info
        Dim dt As Date = Date.Now
        ' Only the time of day is written; the date is in the file name.
        Dim dbg_msg As New StringBuilder(dt.ToString("HH:mm:ss.fff"))
        Using current_process As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess

            Dim thread_info As StringBuilder = dbg_msg

            With thread_info


                ' In Maximum mode, working set, paged memory and thread count are added, padded to
                ' 10, 10 and 3 characters so the columns line up.
                If _DebugMode >= DebugMode.Maximum Then
                    .Append(" ")
                    .Append(current_process.WorkingSet64.ToString.PadLeft(10))
                    .Append(" ")
                    .Append(current_process.PagedMemorySize64.ToString.PadLeft(10))
                    .Append(" ")
                    .Append(current_process.Threads.Count.ToString.PadLeft(3, "0"c))
                End If

                .Append(" ")
                .Append(Threading.Thread.CurrentThread.ManagedThreadId.ToString.PadLeft(4, "0"c))
                .Append(" ")
                ' Each level adds 4 spaces, e.g. level 3 gives 12 spaces.
                .Append(Space(indent_level * INDENT_SIZE))
                .Append(message)
                .Append(Environment.NewLine)
            End With
        End Using


        ' The resulting name is base folder, process folder, application name, optional custom
        ' part, date and ".log", e.g. C:\DebugFiles\MyProc\MyApp.Service.yyyyMMdd.log.
        Dim fileName As New StringBuilder(_FilePath.ToString)
        With fileName
            If _CustomFilePart.Trim.Length > 0 Then
                .Append(".")
                .Append(_CustomFilePart)
            End If
            ' The date is read again here, separately from the timestamp. A message logged just
            ' before midnight can carry a late-evening time yet go into the next day's file.
            .Append(".").Append(Date.Now.ToString("yyyyMMdd")).Append(".log")
        End With

        If _IsLoggingToConsole Then
            Console.Write(_AppName & ":" & dbg_msg.ToString)
        End If

        Try

            ' Only the file write is serialised, and only within this process. The timestamp is
            ' taken before the lock, so lines from different threads can land slightly out of time
            ' order.
            SyncLock _DebugLockObject
                File.AppendAllText(fileName.ToString, dbg_msg.ToString)
            End SyncLock


        Catch ex As DirectoryNotFoundException
            ' Only a missing folder triggers a retry: the folder is created and the write is
            ' attempted once more. Every other failure is dropped silently, so Append never
            ' throws.
            Try
                Dim directoryName As String = Path.GetDirectoryName(fileName.ToString)
                If Not Directory.Exists(directoryName) Then
                    Try
                        Directory.CreateDirectory(directoryName)
                        SyncLock _DebugLockObject
                            File.AppendAllText(fileName.ToString, dbg_msg.ToString)
                        End SyncLock
                    Catch inner_ex As Exception
                    End Try

                End If

            Catch logerror_ex As Exception
            End Try
        Catch ex As Exception
        End Try

        If indent = DebugIndent.Indent Then Interlocked.Increment(_IndentLevel)
        ' The count resets to 0 once it exceeds 25 levels, for example after a 26th unmatched
        ' Indent. The widest indent is therefore 25 * 4 = 100 spaces.
        If _IndentLevel > MAX_INDENT_SPACES Then Interlocked.Exchange(_IndentLevel, 0)
    End Sub

    ''' <summary>
    ''' Gets the enter symbol "=>" and the name of the calling method within its class or module
    ''' and outputs this to the debug log, indenting the following messages.
    ''' <example>'example usage
    ''' debug.EnterMethod()
    ''' 'do some really cool stuff
    ''' End Sub
    ''' </example>
    ''' </summary>
    ''' <remarks>It requires the System.Reflection Library</remarks>
    Public Shared Sub EnterMethod()
        If _DebugEnabled Then
            ' Frame 1 is the caller of this method. If the JIT inlines the caller in a release
            ' build, a different method can be reported.
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name
            Append(message, DebugMode.Normal, DebugIndent.Indent)
        End If
    End Sub

    ''' <summary>
    ''' Gets the enter symbol "=>" and the name of the calling method within its class or module,
    ''' and outputs this to the debug log in the following format, followed by the appendMessage if one is given:
    ''' 
    '''             "=> [class].[methodname] [appendMessage]"
    ''' 
    ''' Nothing is output when the current DebugMode is lower than mode.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub EnterMethod(ByVal mode As DebugMode)

        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name
            Append(message, mode, DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        If _DebugEnabled Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, DebugMode.Normal, DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub EnterMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = ENTER_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, mode, DebugIndent.Indent)
        End If

    End Sub

    ''' <summary>
    ''' Gets the exit symbol "&lt;=" and the name of the calling method within its class or module,
    ''' and outputs this to the debug log in the following format, followed by the appendMessage if one is given:
    '''
    '''             "&lt;= [class].[methodname] [appendMessage]"
    '''
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ExitMethod()
        If _DebugEnabled Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name
            Append(message, DebugMode.Normal, DebugIndent.Outdent)
        End If
    End Sub

    ''' <summary>
    ''' Encapsulates the name of the current method it is called from by using System.Reflection
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ExitMethod(ByVal mode As DebugMode)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name
            Append(message, mode, DebugIndent.Outdent)
        End If

    End Sub

    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        If _DebugEnabled Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, DebugMode.Normal, DebugIndent.Outdent)
        End If
    End Sub

    Public Shared Sub ExitMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim method As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            Dim message As String = EXIT_PREFIX & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, mode, DebugIndent.Outdent)
        End If
    End Sub
    ''' <summary>
    ''' Gets the enter symbol "=>", the source file name and the method name from which this is called
    ''' </summary>
    ''' <param name="mode">This can be set to DebugMode.Off to prevent any logging, 
    ''' or DebugMode.Normal (the default) for most debug messages,
    ''' or to DebugMode.Maximum if you need the most detailed log information for your log</param>
    ''' <param name="appendMessage">Optional String, defaults to an Empty String.</param>
    ''' <param name="memberName">Auto-populated by the .NET Framework, always leave as nothing</param>
    ''' <param name="sourcefilePath">Auto-populated by the .NET Framework, always leave as nothing</param>
    ''' <param name="sourceLineNumber">Auto-populated by the .NET Framework, always leave as nothing</param>
    ''' <remarks>Use this version of the EnterMethod() Sub to avoid the unwanted effect of inlining that 
    ''' can occur in a RELEASE version. To use, just insert the method with empty parentheses e.g.
    ''' Debug.EnterMethod2()
    ''' or
    ''' Debug.EnterMethod2(appendMessage:="Here we go, the saucy details")
    ''' </remarks>
    Public Shared Sub EnterMethod2(Optional ByRef mode As DebugMode = DebugMode.Normal, _
                                   Optional ByVal appendMessage As String = "", _
                                   <CallerMemberName()> Optional ByVal memberName As String = Nothing, _
                                   <CallerFilePath()> Optional ByVal sourcefilePath As String = Nothing, _
                                   <CallerLineNumber()> Optional ByVal sourceLineNumber As Integer = 0)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim class_name As String = ""

            'StackTrace() is rather slow, so CallerMemberName is used instead

            If Not String.IsNullOrEmpty(sourcefilePath) Then
                class_name = Path.GetFileNameWithoutExtension(sourcefilePath)
            End If

            Dim message As String = ENTER_PREFIX & class_name & "." & memberName & " " & appendMessage
            Append(message, mode, DebugIndent.Indent)
        End If

    End Sub

    ''' <summary>
    ''' Gets the exit symbol, the source file name and the method name from which this is called
    ''' </summary>
    ''' <param name="mode">This can be set to DebugMode.Off to prevent any logging, 
    ''' or DebugMode.Normal (the default) for most debug messages,
    ''' or to DebugMode.Maximum if you need the most detailed log information for your log</param>
    ''' <param name="appendMessage">Default to an Empty String.</param>
    ''' <remarks></remarks>
    Public Shared Sub ExitMethod2(Optional ByVal mode As DebugMode = DebugMode.Normal, _
                                  Optional ByVal appendMessage As String = "", _
                                  <CallerMemberName()> Optional ByVal memberName As String = Nothing, _
                                  <CallerFilePath()> Optional ByVal sourcefilePath As String = Nothing, _
                                  <CallerLineNumber()> Optional ByVal sourceLineNumber As Integer = 0)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim class_name As String = ""

            'StackTrace() is rather slow, so CallerMemberName is used instead

            If Not String.IsNullOrEmpty(sourcefilePath) Then
                class_name = Path.GetFileNameWithoutExtension(sourcefilePath)
            End If

            Dim message As String = EXIT_PREFIX & class_name & "." & memberName & " " & appendMessage
            Append(message, mode, DebugIndent.Outdent)
        End If

    End Sub


    ''' <summary>
    ''' Report an error to the user with message box etc. and return text to debug.
    ''' </summary>
    ''' <param name="prompt"></param>
    ''' <param name="ex"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReportError(ByVal prompt As String, _
                                       Optional ByVal ex As Exception = Nothing, _
                                       Optional ByVal silentMode As Boolean = False) As String

        Return ReportError(Nothing, prompt, ex, silentMode, True)
    End Function


    ''' <summary>
    ''' Report an error to the user with message box etc. and return text to debug.
    ''' This function will copy the original exception to the debug log first
    ''' </summary>
    ''' <param name="ownerWindow"></param>
    ''' <param name="prompt"></param>
    ''' <param name="ex"></param>
    ''' <param name="silentMode"></param>
    ''' <param name="reportToMetrics"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReportError(ByVal ownerWindow As Object, _
                                       ByVal prompt As String, _
                                       ByVal ex As Exception, _
                                       Optional ByVal silentMode As Boolean = False, _
                                       Optional ByVal reportToMetrics As Boolean = True) As String

        Dim description As String

        If ex IsNot Nothing Then
            description = ex.Message
            AppendException2(ex)
            Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
        Else
            Return ReportErrorInternal(ownerWindow, prompt, "", silentMode)
        End If
    End Function

    ''' <summary>
    ''' Report an error to the user with message box etc. and return text to debug.
    ''' </summary>
    ''' <param name="ownerWindow">The owner of the Dialog box prompt</param>
    ''' <param name="description"></param>
    ''' <param name="prompt"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks>Typically the description will be the Message property of a corresponding exception object</remarks>
    Public Shared Function ReportError(ByVal ownerWindow As Object, _
                                       ByVal prompt As String, _
                                       ByVal description As String, _
                                       ByVal silentMode As Boolean) As String

        Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
    End Function

    ''' <summary>
    ''' Report an error to the user with message box etc. and return text to debug.
    ''' </summary>
    ''' <param name="prompt">The message prompt</param>
    ''' <param name="description"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks>Typically the description will be the Message property of a corresponding exception object</remarks>
    Public Shared Function ReportError(ByVal prompt As String, _
                                       ByVal description As String, _
                                       ByVal silentMode As Boolean) As String

        Return ReportErrorInternal(Nothing, prompt, description, silentMode)

    End Function

    ''' <summary>
    ''' Use this method name when reporting your own First Chance Exception Handler (FCEH)
    ''' </summary>
    ''' <param name="prompt"></param>
    ''' <param name="description"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks>This overload should be avoided as it does not include the ownerWindow which may
    ''' be required to inform windows of the owner of the dialog prompt</remarks>
    <Obsolete("ReportError2 is deprecated, use overload of ReportError instead")>
    Public Shared Function ReportError2(ByVal prompt As String, _
                                        ByVal description As String, _
                                        ByVal silentMode As Boolean) As String

        Return ReportErrorInternal(Nothing, prompt, description, silentMode)

    End Function


    ''' <summary>
    ''' Provides a single error reporting an handling function for use elsewhere in this code
    ''' This function directly reports errors end error descriptions and shows a user prompt
    ''' </summary>
    ''' <param name="ownerWindow"></param>
    ''' <param name="prompt"></param>
    ''' <param name="description"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ReportErrorInternal(ByVal ownerWindow As Object, _
                                                ByVal prompt As String, _
                                                ByVal description As String, _
                                                ByVal silentMode As Boolean) As String

        ' Both values are made non-null and trimmed, so the comparisons below and the text never
        ' see Nothing.
        prompt = (If(prompt, "")).Trim()
        description = (If(description, "")).Trim()

        Dim message As String

        If description > "" Then
            ' For example, "saving settings" with "Access denied" gives: There was a problem
            ' saving settings and the error's description was reported as :, then two line breaks,
            ' then "Access denied" in quotes.
            message = String.Format("There was a problem {0} and the error's description was reported as : {1}{1}""{2}""", _
                             prompt, vbLf, description)

        Else

            message = "There was a problem " & prompt

        End If

        ' The text is logged at Normal mode before any dialog appears, and the same text is
        ' returned to the caller.
        Append(message)

        If Not silentMode Then
            Dim current_app_name As String = ""

            Try
                Dim attributes As Object() = Assembly.GetEntryAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), True)
                If attributes IsNot Nothing AndAlso attributes.Length > 0 Then

                    ' The assembly title is shown as the caption when present; otherwise the full
                    ' assembly name is used.
                    current_app_name = (TryCast(attributes(0), AssemblyTitleAttribute)).Title
                Else
                    current_app_name = Assembly.GetEntryAssembly().GetName.FullName
                End If
            Catch ex As Exception
                current_app_name = Assembly.GetEntryAssembly().GetName.FullName
            End Try

            ' A temporary topmost form owns the box so it appears above other windows. The form is
            ' disposed once the box closes.
            Using your_previously_existing_form As New Form With {.TopMost = True}
                MessageBox.Show(your_previously_existing_form, message, current_app_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using
        End If
        Return message
    End Function

    Private Shared Function SanitiseFilename(ByVal filename As String, _
                                             Optional ByVal replacementChar As String = "") As String
        Try
            Return System.Text.RegularExpressions.Regex.Replace(filename, "[^\s\w\.@-]", replacementChar)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Inserts a stack trace into the debug output.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub StackTrace()
        If _DebugEnabled Then
            Append(New StackTrace().ToString, DebugMode.Normal)
        End If
    End Sub

    Public Shared Async Function CleanupAsync() As Task
        ' Cleanup runs on a pool thread, so the file scan and the 10 ms pauses between deletions
        ' do not block the caller.
        Await Task.Run(AddressOf Cleanup)
    End Function


    Public Shared Async Function CleanupAsync(ByVal maxDebugFileAge As TimeSpan) As Task
        Await Task.Run(Sub() Cleanup(maxDebugFileAge))
    End Function


    ''' <summary>
    ''' Callers cannot await this Async Sub; it returns to them at the first Await, and the report
    ''' then runs on a pool thread.
    ''' </summary>
    Public Shared Async Sub ReportErrorAsync(ByVal prompt As String, Optional ByVal ex As Exception = Nothing, Optional ByVal silentMode As Boolean = False)

        Await Task.Run(Sub() ReportError(Nothing, prompt, ex, silentMode, True))
    End Sub

End Class
