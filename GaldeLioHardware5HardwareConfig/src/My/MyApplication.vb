' Starts the application: configures the toolkit license, debug logging and usage metrics,
' computes version and build-date text, then begins a background update check. Startup runs these
' in order, and the update check relies on the synchronization context installed just before it.
' The update check creates a SparkleUpdater whose settings live under the shared per-user registry
' key, quietly checks for an update and, if one exists, shows the update dialog after a delay.
' Updater exit events record a metrics event and close the main form.
Imports Xceed.Wpf.Toolkit
Imports GaldeLio.Common5
Imports NetSparkleUpdater
Imports NetSparkleUpdater.Enums
Imports System.Windows.Threading

Namespace My
	Partial Friend Class MyApplication

		''' <summary>
		''' Updater configuration that keeps its saved state beneath the application's shared
		''' per-user registry key instead of a path derived from the assembly.
		''' </summary>
		Private Class SparkleBRRegistryConfiguration
			Inherits NetSparkleUpdater.Configurations.RegistryConfiguration

			''' <summary>
			''' The reference assembly is passed straight to the reflection accessor; the update
			''' setup passes Nothing.
			''' </summary>
			Public Sub New(referenceAssembly As String)
				MyBase.New(New NetSparkleUpdater.AssemblyAccessors.AssemblyReflectionAccessor(referenceAssembly))
			End Sub

			' Note: The override must be named BuildRegistryPath for registry access to work
			Public Overrides Function BuildRegistryPath() As String
				Return HardwareShared.SharedHkcuRegistryKey & "\AutoUpdate"
			End Function
		End Class

		''' <summary>
		''' Shared by startup and the updater exit handlers, which record events through it.
		''' </summary>
		Friend AppMetrics As New Metrics

		Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup

			Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

			' p starts empty for debug initialisation and is then reused to hold the startup
			' message.
			Dim p As String = ""
			Dim myArgs As List(Of String) = Environment.GetCommandLineArgs().ToList()

			___BRDebug.InitDebug(p, myArgs)

			' Initialize ApplicationCenter Metrics for tracking
			AppMetrics.InitializeApplication("00000000-0000-0000-0000-000000000000", "00000000-0000-0000-0000-000000000000", "HardwareConfig")

			' Set user name for tracking
			Metrics.SetUserId(My.Computer.Name)

			p = My.Application.Info.Title & " started."
			___BRDebug.Append(p, DebugMode.Normal, DebugIndent.None)

			' The version text is computed before the update check begins.
			Call GetVersionText()
			' Installing a Windows Forms context before calling the Async Sub makes its awaits
			' resume on the UI thread, so the delayed update dialog is shown there.
			System.Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
			Call SetupUpdateHandlerAsync()

		End Sub

		''' <summary>
		''' Unhandled exceptions are only logged at Serious level; the handler does not change
		''' whether the application exits.
		''' </summary>
		Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
			Call ___BRDebug.AppendException(DebugMode.Serious, e.Exception)
		End Sub

		Private _ProfileName As String = "Profile1"		' <- this is the default name

		Public Property ProfileName As String
			Get
				Return _ProfileName
			End Get
			Set(value As String)
				' Null, empty or whitespace-only names fall back to the default, so the getter
				' never returns a blank name.
				If String.IsNullOrWhiteSpace(value) Then
					_ProfileName = "Profile1"		' <- this is the default name
				Else
					_ProfileName = value
				End If
			End Set
		End Property

		Public Property VersionText As String = ""
		Private Sub GetVersionText()
			Dim ExecutingAssembly As System.Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
			Dim myVersionText As String = ""

			' 5.16.22140.749
			Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(ExecutingAssembly.Location)
			Dim myAppVersion As String = fvi.FileVersion
			Dim myInformationVersion As String = GetInformationalVersion(System.Reflection.Assembly.GetExecutingAssembly)
			' An empty product version falls back to the assembly version from
			' My.Application.Info.
			If myInformationVersion = "" Then
				myInformationVersion = My.Application.Info.Version.ToString()
			End If
			myVersionText = String.Format("Version {0} (v{1})", myInformationVersion, myAppVersion)

			' BuildDateText is filled here as a side effect and stays empty when the build number
			' cannot be decoded.
			Call GetBuildText(fvi)

			Me.VersionText = myVersionText
		End Sub

		Public Property BuildDateText As String = ""
		Public Sub GetBuildText(fvi As FileVersionInfo)
			' Build Date/Time
			If fvi.FileBuildPart > 17000 Then
				Dim tmpYear As Integer = fvi.FileBuildPart
				Dim tmpTime As Integer = fvi.FilePrivatePart
				Try
					' For build 22140 and private part 749, the year is 2000+22, 140 days are
					' added and one removed (day 140 of that year), then 7 hours and 49 minutes.
					' Invalid values throw and are ignored.
					Dim tmpDate As Date = New Date((2000 + tmpYear \ 1000), 1, 1)
					tmpDate = tmpDate.AddDays(tmpYear Mod 1000)
					tmpDate = tmpDate.AddDays(-1)
					tmpDate = tmpDate.AddHours(tmpTime \ 100)
					Dim BuildDate As Date = tmpDate.AddMinutes(tmpTime Mod 100)
					Me.BuildDateText = String.Format(" (Built: {0})", BuildDate.ToString)
				Catch ex As Exception

				End Try
			End If
		End Sub

		''' <summary>
		''' Returns the file's product version, or an empty string if none is set.
		''' </summary>
		Public Function GetInformationalVersion(myAssembly As Reflection.Assembly) As String
			' 5.16.22952.1616
			Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
			Dim myInformationVersion As String = fvi.ProductVersion
			Return myInformationVersion
		End Function

		Friend WithEvents SparkleHandler As SparkleUpdater

		''' <summary>
		''' Any earlier updater is disposed first, so repeated calls leave only one handler attached
		''' to the events.
		''' </summary>
		Friend Async Sub SetupUpdateHandlerAsync()
			If Not SparkleHandler Is Nothing Then
				SparkleHandler.Dispose()
				SparkleHandler = Nothing
			End If

			Dim mainIconFileName As String = System.Reflection.Assembly.GetEntryAssembly.ManifestModule.FullyQualifiedName
			Dim AppCastUrl As String = "https://api.appcenter.ms/v0.1/public/sparkle/apps/00000000-0000-0000-0000-000000000000"
			Try
				' Strict security mode with the named DSA public key file is used to verify
				' downloaded updates.
				SparkleHandler = New SparkleUpdater(AppCastUrl, New NetSparkleUpdater.SignatureVerifiers.DSAChecker(NetSparkleUpdater.Enums.SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With
				{
					.Configuration = New SparkleBRRegistryConfiguration(Nothing)
				}
				SparkleHandler.UIFactory = New NetSparkleUpdater.UI.WinForms.UIFactory(Icon.ExtractAssociatedIcon(mainIconFileName))
				SparkleHandler.ShowsUIOnMainThread = True
				SparkleHandler.SecurityProtocolType = Net.SecurityProtocolType.Tls12

				Dim updateTask As Task(Of UpdateInfo) = SparkleHandler.CheckForUpdatesQuietly(True)
				Dim updatesResult As UpdateInfo = Await updateTask

				' Any other status ends the check silently; failures from the check or the dialog
				' go to the error report below.
				If updatesResult.Status = UpdateStatus.UpdateAvailable Then
					' Wait 10 seconds and then make the NetSparkle UI show up
					Await Task.Delay(10000)
					SparkleHandler.ShowUpdateNeededUI(False)
				End If

			Catch ex As Exception
				___BRDebug.ReportError($"checking the Updates server for any updates for {My.Application.Info.ProductName}", ex, False)
			End Try
		End Sub

		''' <summary>
		''' Both the async and the sync exit events record the same metrics event.
		''' </summary>
		Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As System.ComponentModel.CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
			AppMetrics.TrackEvent("ExitForAutomaticUpdate")
			Await Task.CompletedTask
		End Function

		Private Sub SparkleHandler_PreparingToExit(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles SparkleHandler.PreparingToExit
			AppMetrics.TrackEvent("ExitForAutomaticUpdate")
		End Sub

		Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
			Await Task.CompletedTask
			' Close the main window below
			Try
				' The main form is closed synchronously at Send priority on the current thread's
				' dispatcher; any exception from closing is ignored.
				Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Send, New Action(Sub()
														My.Application.MainForm.Close()
													End Sub))
			Catch ex As Exception

			End Try

		End Function

	End Class

End Namespace
