Namespace My

	''' <summary>
	''' The start: Visual Basic's application framework shows SplashForm, then MainForm2, and ends when
	''' the main form closes. An unhandled exception shows ErrorDialog and the program goes on.
	''' </summary>
	Partial Friend Class MyApplication

		Private _showingError As Boolean

		<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
		Public Sub New()
			MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
			Me.IsSingleInstance = False
			Me.EnableVisualStyles = True
			Me.SaveMySettingsOnExit = True
			Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
		End Sub

		<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
		Protected Overrides Sub OnCreateMainForm()
			Me.MainForm = Global.My.MyProject.Forms.MainForm2
		End Sub

		<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
		Protected Overrides Sub OnCreateSplashScreen()
			Me.SplashScreen = Global.My.MyProject.Forms.SplashForm
		End Sub

		''' <summary>
		''' Runs while the splash shows: the debug log from the command line, the build age and the
		''' settings store. A stale build says so and does not start.
		''' </summary>
		Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
			Global.DebugLog.EnableFromCommandLine()
			Global.BuildAgeCheck.GetBuildOffset()
			If Global.BuildAgeCheck.BuildStale Then
				Me.HideSplashScreen()
				Global.System.Windows.Forms.MessageBox.Show("This build is more than 150 days old and no longer runs.", Me.Info.Title, Global.System.Windows.Forms.MessageBoxButtons.OK, Global.System.Windows.Forms.MessageBoxIcon.Stop)
				e.Cancel = True
				Return
			End If
			Global.SettingsStore.Load()
		End Sub

		''' <summary>Under Mono the framework also routes the form thread's exceptions (Application.ThreadException) here.</summary>
		Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Global.Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
			ShowError(e.Exception)
			e.ExitApplication = False
		End Sub

		''' <summary>One ErrorDialog at a time: an error raised while it shows only goes to the debug log.</summary>
		Private Sub ShowError(ByVal ex As Exception)
			Global.ErrorDetails.SetError(ex)
			If _showingError Then Return
			_showingError = True
			Try
				Using dialog As New Global.ErrorDialog()
					dialog.ShowDialog()
				End Using
			Finally
				_showingError = False
			End Try
		End Sub

	End Class

End Namespace
