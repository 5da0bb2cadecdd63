' Handles application-level events for a WinForms hardware monitor. On startup it sets up debug
' logging and metrics, builds version and build-date strings from the executable's file version,
' installs a WinForms synchronization context, then starts an update check without awaiting it.
' The update check creates a SparkleUpdater that keeps its settings under a registry path built
' from a shared HKCU key. If an update is found, it waits ten seconds and then shows the update
' UI. The updater's exit events record a metrics event and close the main form.
Imports System.Net
Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices
Imports GaldeLio.Common5
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater
Imports System.ComponentModel
Imports GaldeLio.HardwareServiceCore5.Hardware
Imports NetSparkleUpdater.SignatureVerifiers
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.AssemblyAccessors

Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' One metrics instance is shared by startup and the updater exit handlers.
        ''' </summary>
        Friend AppMetrics As Metrics = New Metrics()
        Private Class SparkleBRRegistryConfiguration
            Inherits RegistryConfiguration

            Public Sub New(referenceAssembly As String)
                MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
            End Sub

            ''' <summary>
            ''' Puts the updater's stored settings in an AutoUpdate subkey under the app's shared
            ''' HKCU key, not the base class's default location.
            ''' </summary>
            Public Overrides Function BuildRegistryPath() As String
                Return HardwareShared.SharedHkcuRegistryKey & "\AutoUpdate"
            End Function
        End Class

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

            InitDebug("")

            AppMetrics.InitializeApplication("APP_CENTER_APP_ID", "APP_CENTER_APP_ID", "HardwareMonitor")
            Metrics.SetUserId(My.Computer.Name)

            GetVersionText()
            ' Startup runs before the main form exists, so the context is installed here. Awaits
            ' in SetupUpdateHandlerAsync then resume on the UI thread, where the update UI is
            ' created.
            System.Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            ' This is an Async Sub and is not awaited, so the "started" line is logged before the
            ' check finishes.
            SetupUpdateHandlerAsync() ' start the updates system

            Append($"{My.Application.Info.Title} started.", DebugMode.Normal, DebugIndent.None)

        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' Restores a minimized window before making it visible, so a repeat launch brings the
            ' existing form back.
            My.Application.MainForm.WindowState = FormWindowState.Normal
            My.Application.MainForm.Visible = True
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs) Handles Me.UnhandledException
            AppendException(DebugMode.Error, e.Exception)
        End Sub

        Public Property VersionText As String = ""
        Public Property BuildDateText As String = ""

        ''' <summary>
        ''' Prefers the product version and falls back to the assembly version only when it is empty
        ''' or Nothing. The file version is appended in parentheses.
        ''' </summary>
        Private Sub GetVersionText()
            Dim thisAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim myFvi = FileVersionInfo.GetVersionInfo(thisAssembly.Location)
            Dim fvi As String = myFvi.FileVersion
            Dim ver = GetInformationalVersion(thisAssembly)
            If ver = "" Then
                ver = My.Application.Info.Version.ToString
            End If
            VersionText = $"Version {ver} (v{fvi})"

            GetBuildText(myFvi)

        End Sub
        Public Sub GetBuildText(fvi As FileVersionInfo)
            ' The build part holds the year offset in thousands plus the day of year, and the
            ' private part holds hours*100+minutes. For example, 23045 and 1430 give 2023-01-01,
            ' plus 45 days, minus 1, which is Feb 14 2023 at 14:30.
            If fvi.FileBuildPart > 17000 Then
                Dim daysSince2000 = fvi.FileBuildPart
                Dim secondsInToday = fvi.FilePrivatePart

                Try

                    Dim buildIntroDate As Date = New Date(2000 + (daysSince2000 \ 1000), 1, 1)
                    buildIntroDate = buildIntroDate.AddDays(daysSince2000 Mod 1000).AddDays(-1)

                    Dim buildHours = secondsInToday \ 100
                    ' Values above 59 are not rejected; they simply roll into later hours when
                    ' added.
                    Dim buildMins = secondsInToday Mod 100

                    buildIntroDate = buildIntroDate.AddHours(buildHours)

                    Dim buildDate As Date = buildIntroDate.AddMinutes(buildMins)

                    BuildDateText = $" (Built: {buildDate.ToString()})"

                Catch ex2 As Exception
                End Try
            End If
        End Sub
        Public Function GetInformationalVersion(myAssembly As Assembly) As String
            Dim myFvi = FileVersionInfo.GetVersionInfo(myAssembly.Location)
            ' May be Nothing; the caller's comparison with "" treats that as empty.
            Return myFvi.ProductVersion
        End Function

        Friend WithEvents SparkleHandler As SparkleUpdater

        Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
            AppMetrics.TrackEvent("ExitForAutomaticUpdate")
        End Sub

        Friend Async Sub SetupUpdateHandlerAsync()

            Try
                ' Disposing the previous updater lets this method be called again without two
                ' updaters running.
                If SparkleHandler IsNot Nothing Then
                    SparkleHandler.Dispose()
                    SparkleHandler = Nothing
                End If

                Dim myAssembly As String = Assembly.GetEntryAssembly.ManifestModule.FullyQualifiedName
                Dim appCastUrl As String = "https://api.appcenter.ms/v0.1/public/sparkle/apps/APP_CENTER_APP_ID"
                ' Signatures are checked for software downloads only, against the named public key
                ' file.
                SparkleHandler = New SparkleUpdater(appCastUrl, New DSAChecker(NetSparkleUpdater.Enums.SecurityMode.OnlyVerifySoftwareDownloads, Nothing, "NetSparkle_DSA.pub")) With {
                    .Configuration = New SparkleBRRegistryConfiguration(Nothing)
                }
                SparkleHandler.UIFactory = New NetSparkleUpdater.UI.WinForms.UIFactory(System.Drawing.Icon.ExtractAssociatedIcon(myAssembly))
                SparkleHandler.ShowsUIOnMainThread = True
                SparkleHandler.SecurityProtocolType = SecurityProtocolType.Tls12

                ' The quiet check shows no UI by itself, so UI appears only once an update is
                ' confirmed.
                Dim info As UpdateInfo = Await SparkleHandler.CheckForUpdatesQuietly(True)

                If info.Status <> UpdateStatus.UpdateAvailable Then Return ' Exit if there is no Update Available.
                ' An update was found: rest for a few seconds here, then show the update UI.
                Await Task.Delay(10000) ' this yields control for 10 seconds, handling routine ops and regular events.
                SparkleHandler.ShowUpdateNeededUI(False)
            Catch ex As Exception
                ' Errors are reported here rather than thrown, because an exception from an Async
                ' Sub would escape to the synchronization context.
                ReportError($"checking the Updates server for any updates for {My.Application.Info.ProductName}", ex, False)
            End Try
        End Sub

        Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
            AppMetrics.TrackEvent("ExitForAutomaticUpdate")
            Await Task.CompletedTask() ' returns immediately, yet without hanging until this completes.
        End Function

        Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
            Await Task.CompletedTask

            Try
                Dim thisDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
                ' Send priority runs the close synchronously on this thread's dispatcher. Closing
                ' the main form ends the application so the update can proceed. Failures are
                ' ignored.
                thisDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Sub() My.Application.MainForm.Close()))
            Catch ex As Exception
                ' ignore
            End Try

        End Function

    End Class
End Namespace
