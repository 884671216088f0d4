Imports System.Windows.Forms

''' <summary>
''' The window: the layout kept through SettingsStore from one start to the next, the build age check,
''' an error shown once in ErrorDialog and the /debug switch of a started App.exe.
''' </summary>
Public Class WindowTests
	Implements IDisposable

	Private ReadOnly _dir As String = TestImages.NewFolder()
	Private ReadOnly _savedConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

	Public Sub New()
		' SettingsStore keeps its files under ApplicationData: here a folder of the test's own.
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		AppState.IsShuttingDown = False
		BuildAgeCheck.BuildStale = False
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _savedConfig)
		Directory.Delete(_dir, True)
	End Sub

	''' <summary>The main form as the start makes it: the store loaded from its files, then My.Forms.MainForm2 shown.</summary>
	Private Shared Function Start() As MainForm2
		SettingsStore.Load()
		Dim form As MainForm2 = AppInstances.GetForms().MainForm2
		form.Show()
		StartTests.Pump(200)
		Return form
	End Function

	<Fact>
	Public Sub LayoutSavedAtCloseComesBackAtTheNextStart()
		Dim form As MainForm2 = Start()
		form.Bounds = New Drawing.Rectangle(70, 50, 900, 600)
		StartTests.Pump(200)
		form.MainSplit.SplitterDistance = 300
		form.BodySplit.SplitterDistance = 200
		form.FileList.Columns(0).Width = 123
		form.Close()
		Assert.True(File.Exists(Path.Combine(_dir, AppInstances.GetProjectStore().Info.AssemblyName, "nome.dat")))

		form = Start()
		Try
			Assert.Equal(New Drawing.Rectangle(70, 50, 900, 600), form.Bounds)
			Assert.Equal(300, form.MainSplit.SplitterDistance)
			Assert.Equal(200, form.BodySplit.SplitterDistance)
			Assert.Equal(123, form.FileList.Columns(0).Width)
		Finally
			form.Close()
		End Try
	End Sub

	<Fact>
	Public Sub BuildMoreThan150DaysOldIsStale()
		' The build under test is fresh: it may start.
		BuildAgeCheck.GetBuildOffset()
		Assert.False(BuildAgeCheck.BuildStale)

		' The same App.exe with its build number (days since 2000) put 151 days back in its Assembly row
		' (hash id 8004h, then major, minor, build, revision), run in a domain of its own.
		Dim app As Reflection.Assembly = GetType(MainForm2).Assembly
		Dim v As Version = app.GetName().Version
		Dim row As Byte() = BitConverter.GetBytes(&H8004).Concat(New Integer() {v.Major, v.Minor, v.Build, v.Revision}.SelectMany(Function(n) BitConverter.GetBytes(CUShort(n)))).ToArray()
		Dim image As Byte() = File.ReadAllBytes(app.Location)
		Dim latin As Text.Encoding = Text.Encoding.GetEncoding(28591)
		Dim at As Integer = latin.GetString(image).IndexOf(latin.GetString(row), StringComparison.Ordinal)
		Assert.True(at > 0)
		BitConverter.GetBytes(CUShort(v.Build - 151)).CopyTo(image, at + 8)
		File.WriteAllBytes(Path.Combine(_dir, "App.exe"), image)
		File.Copy(GetType(WindowTests).Assembly.Location, Path.Combine(_dir, "Tests.dll"))
		Dim domain As AppDomain = AppDomain.CreateDomain("old build", Nothing, New AppDomainSetup With {.ApplicationBase = _dir})
		Try
			domain.DoCallBack(AddressOf CheckBuildAge)
			Assert.Equal(v.Build - 151, domain.GetData("build"))
			Assert.True(CBool(domain.GetData("stale")))
		Finally
			AppDomain.Unload(domain)
		End Try
	End Sub

	Private Shared Sub CheckBuildAge()
		BuildAgeCheck.GetBuildOffset()
		AppDomain.CurrentDomain.SetData("build", AppInstances.GetProjectStore().Info.Version.Build)
		AppDomain.CurrentDomain.SetData("stale", BuildAgeCheck.BuildStale)
	End Sub

	<Fact>
	Public Sub AnExceptionOnTheFormThreadShowsItsMessageInErrorDialogOnce()
		' My.Application as the start runs it: its Startup event, then an exception thrown on the
		' form thread (as by a menu handler), which Windows Forms hands to Application.ThreadException.
		Dim app As Object = AppInstances.GetProjectStore()
		Dim startup As New ApplicationServices.StartupEventArgs(New ObjectModel.ReadOnlyCollection(Of String)(New String() {}))
		GetType(ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnStartup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, New Object() {startup})
		Dim shown As New List(Of String)
		Using t As New Timer() With {.Interval = 50}
			AddHandler t.Tick, Sub()
				For Each dialog In Application.OpenForms.OfType(Of ErrorDialog)().ToArray()
					shown.Add(dialog.MessageBox.Text)
					dialog.Close()
				Next
			End Sub
			t.Start()
			Application.OnThreadException(New IOException("sector 12 cannot be read"))
		End Using
		Assert.Equal(New String() {"sector 12 cannot be read"}, shown)
	End Sub

	<Fact>
	Public Sub DebugSwitchWithAFileNameWritesTheLogThere()
		Dim log As String = Path.Combine(_dir, "trace.txt")
		Dim info As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, """" & GetType(MainForm2).Assembly.Location & """ /debug" & log)
		info.UseShellExecute = False
		info.EnvironmentVariables("XDG_CONFIG_HOME") = _dir
		Using app As Process = Process.Start(info)
			Dim until As Date = Now.AddSeconds(30)
			While Not (File.Exists(log) AndAlso New FileInfo(log).Length > 2) AndAlso Not app.HasExited AndAlso Now < until
				Threading.Thread.Sleep(100)
			End While
			If Not app.HasExited Then app.Kill()
			app.WaitForExit()
		End Using
		Assert.Contains(" T:1] ", File.ReadAllText(log))
	End Sub

End Class
