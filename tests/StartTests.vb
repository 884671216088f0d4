Imports System.Windows.Forms

''' <summary>
''' The start: the main form made as the start makes it (My.Forms.MainForm2 after SettingsStore.Load),
''' shown, with events pumped until RunStart has run on IdleTimer's first tick and RefreshTimer has ticked.
''' </summary>
Public Class StartTests
	Implements IDisposable

	Private ReadOnly _dir As String = TestImages.NewFolder()
	Private ReadOnly _drives As String = Path.Combine(_dir, "drives")
	Private ReadOnly _savedDrives As String = Environment.GetEnvironmentVariable(HostDrives.FolderVariable)
	Private ReadOnly _savedConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
	Private ReadOnly _errors As New List(Of Exception)

	Public Sub New()
		' Settings go to a folder of the test's own (SettingsStore keeps them under ApplicationData).
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
		Environment.SetEnvironmentVariable(HostDrives.FolderVariable, _drives)
		Directory.CreateDirectory(_drives)
		AddHandler Application.ThreadException, AddressOf Failed
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		RemoveHandler Application.ThreadException, AddressOf Failed
		For Each disk In ScanState.Items.Concat(ScanState.PendingItems).OfType(Of AppInfo.SizedFileEntry)().ToList()
			disk.Close()
		Next
		ScanState.Items.Clear()
		ScanState.PendingItems.Clear()
		AppState.IsShuttingDown = False
		Environment.SetEnvironmentVariable(HostDrives.FolderVariable, _savedDrives)
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _savedConfig)
		Directory.Delete(_dir, True)
	End Sub

	Private Sub Failed(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
		_errors.Add(e.Exception)
	End Sub

	''' <summary>Pumps events for at least ms milliseconds.</summary>
	Friend Shared Sub Pump(ByVal ms As Integer)
		Dim until As Date = Now.AddMilliseconds(ms)
		While Now < until
			Application.DoEvents()
			Threading.Thread.Sleep(10)
		End While
	End Sub

	<Fact>
	Public Sub MainFormShowsItsStartPageWithTheDrivesListed()
		File.WriteAllBytes(Path.Combine(_drives, "disk0.img"), New Byte(2048 * 512 - 1) {})
		SettingsStore.Load()
		Dim form As MainForm2 = AppInstances.GetForms().MainForm2
		form.Show()
		' IdleTimer's first tick runs RunStart; RefreshTimer ticks once a second.
		Pump(1500)

		Assert.Empty(_errors)
		Assert.Equal(New TabPage() {form.StartTab}, form.ViewTabs.TabPages.Cast(Of TabPage)())
		Assert.Same(form.StartTab, form.ViewTabs.SelectedTab)
		Dim disks = form.TileView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Tag).OfType(Of AppInfo.Disk)()
		Assert.Contains(disks, Function(d) d.GetPath() = HostDrives.PhysicalDrivePath(0))

		form.Close()
		Assert.True(form.IsDisposed)
	End Sub

End Class
