<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class MainForm2
	Inherits System.Windows.Forms.Form

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm2))
		Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732835053), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732835065), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup3 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834949), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup4 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834978), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup5 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834987), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup6 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834883), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup7 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834911), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup8 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834941), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup9 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834836), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup10 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732834865), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup11 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732831697), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup12 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732831738), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup13 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732831628), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup14 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732831654), System.Windows.Forms.HorizontalAlignment.Left)
		Dim ListViewGroup15 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup(StringTable.GetString(-1732831675), System.Windows.Forms.HorizontalAlignment.Left)
		Me.LargeIcons = New System.Windows.Forms.ImageList(Me.components)
		Me.SmallIcons = New System.Windows.Forms.ImageList(Me.components)
		Me.MainToolbar = New System.Windows.Forms.ToolStrip()
		Me.OpenSplitButton = New System.Windows.Forms.ToolStripSplitButton()
		Me.OpenFileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.RecentMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.SettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.HelpMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.QuitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.ThirdSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.CloseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.FirstButton = New System.Windows.Forms.ToolStripButton()
		Me.ToggleButton = New System.Windows.Forms.ToolStripButton()
		Me.HistoryDropDown = New System.Windows.Forms.ToolStripDropDownButton()
		Me.CopyMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.PasteMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.AboutMenuItem = New System.Windows.Forms.ToolStripMenuItem()
		Me.FirstSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.OpenButton = New System.Windows.Forms.ToolStripButton()
		Me.SecondSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.ReloadButton = New System.Windows.Forms.ToolStripButton()
		Me.InfoLabel = New System.Windows.Forms.ToolStripLabel()
		Me.StatusBar = New System.Windows.Forms.StatusStrip()
		Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
		Me.ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
		Me.RefreshTimer = New System.Windows.Forms.Timer(Me.components)
		Me.FolderDialog = New System.Windows.Forms.FolderBrowserDialog()
		Me.OpenFilesDialog = New System.Windows.Forms.OpenFileDialog()
		Me.IdleTimer = New System.Windows.Forms.Timer(Me.components)
		Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
		Me.ExportFileDialog = New System.Windows.Forms.SaveFileDialog()
		Me.ProgressTimer = New System.Windows.Forms.Timer(Me.components)
		Me.ImportFileDialog = New System.Windows.Forms.OpenFileDialog()
		Me.ViewTabs = New SuppressingTabControl()
		Me.StartTab = New System.Windows.Forms.TabPage()
		Me.TileLayout = New System.Windows.Forms.TableLayoutPanel()
		Me.TileView = New System.Windows.Forms.ListView()
		Me.TitleHeader = New System.Windows.Forms.ColumnHeader()
		Me.KindHeader = New System.Windows.Forms.ColumnHeader()
		Me.LinkLabel = New System.Windows.Forms.Label()
		Me.BrowseTab = New System.Windows.Forms.TabPage()
		Me.MainSplit = New System.Windows.Forms.SplitContainer()
		Me.PreviewToolbar = New System.Windows.Forms.ToolStrip()
		Me.PreviousButton = New System.Windows.Forms.ToolStripButton()
		Me.AddButton = New System.Windows.Forms.ToolStripButton()
		Me.RemoveButton = New System.Windows.Forms.ToolStripButton()
		Me.NextButton = New System.Windows.Forms.ToolStripButton()
		Me.FolderTree = New System.Windows.Forms.TreeView()
		Me.BodySplit = New System.Windows.Forms.SplitContainer()
		Me.PathLabel = New System.Windows.Forms.Label()
		Me.FileList = New VirtualListView()
		Me.NameHeader = New System.Windows.Forms.ColumnHeader()
		Me.DetailHeader = New System.Windows.Forms.ColumnHeader()
		Me.SizeHeader = New System.Windows.Forms.ColumnHeader()
		Me.ModifiedHeader = New System.Windows.Forms.ColumnHeader()
		Me.ContentTabs = New System.Windows.Forms.TabControl()
		Me.ImageTab = New System.Windows.Forms.TabPage()
		Me.PreviewImage = New System.Windows.Forms.PictureBox()
		Me.TextTab = New System.Windows.Forms.TabPage()
		Me.WarningLabel = New System.Windows.Forms.Label()
		Me.TextPreview = New System.Windows.Forms.RichTextBox()
		Me.MessageTab = New System.Windows.Forms.TabPage()
		Me.MessageLabel = New System.Windows.Forms.Label()
		Me.LogTab = New System.Windows.Forms.TabPage()
		Me.HexPreview = New System.Windows.Forms.TextBox()
		Me.MainToolbar.SuspendLayout()
		Me.StatusBar.SuspendLayout()
		Me.ViewTabs.SuspendLayout()
		Me.StartTab.SuspendLayout()
		Me.TileLayout.SuspendLayout()
		Me.BrowseTab.SuspendLayout()
		Me.MainSplit.Panel1.SuspendLayout()
		Me.MainSplit.Panel2.SuspendLayout()
		Me.MainSplit.SuspendLayout()
		Me.PreviewToolbar.SuspendLayout()
		Me.BodySplit.Panel1.SuspendLayout()
		Me.BodySplit.Panel2.SuspendLayout()
		Me.BodySplit.SuspendLayout()
		Me.ContentTabs.SuspendLayout()
		Me.ImageTab.SuspendLayout()
		CType(Me.PreviewImage, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.TextTab.SuspendLayout()
		Me.MessageTab.SuspendLayout()
		Me.LogTab.SuspendLayout()
		Me.SuspendLayout()
		'
		'LargeIcons
		'
		Me.LargeIcons.ImageStream = CType(resources.GetObject(StringTable.GetString(-1732831565)), System.Windows.Forms.ImageListStreamer)
		' Without the art in the resources the list gets blank images, so the key names below have a place.
		If Me.LargeIcons.Images.Count = 0 Then Me.LargeIcons.Images.AddStrip(New System.Drawing.Bitmap(12 * Me.LargeIcons.ImageSize.Width, Me.LargeIcons.ImageSize.Height))
		Me.LargeIcons.TransparentColor = System.Drawing.Color.Magenta
		Me.LargeIcons.Images.SetKeyName(0, StringTable.GetString(-1732831601))
		Me.LargeIcons.Images.SetKeyName(1, StringTable.GetString(-1732831494))
		Me.LargeIcons.Images.SetKeyName(2, StringTable.GetString(-1732831518))
		Me.LargeIcons.Images.SetKeyName(3, StringTable.GetString(-1732831540))
		Me.LargeIcons.Images.SetKeyName(4, StringTable.GetString(-1732831436))
		Me.LargeIcons.Images.SetKeyName(5, StringTable.GetString(-1732831458))
		Me.LargeIcons.Images.SetKeyName(6, StringTable.GetString(-1732831483))
		Me.LargeIcons.Images.SetKeyName(7, StringTable.GetString(-1732831540))
		Me.LargeIcons.Images.SetKeyName(8, StringTable.GetString(-1732831382))
		Me.LargeIcons.Images.SetKeyName(9, StringTable.GetString(-1732831406))
		Me.LargeIcons.Images.SetKeyName(10, StringTable.GetString(-1732831305))
		Me.LargeIcons.Images.SetKeyName(11, StringTable.GetString(-1732831334))
		'
		'SmallIcons
		'
		Me.SmallIcons.ImageStream = CType(resources.GetObject(StringTable.GetString(-1732831360)), System.Windows.Forms.ImageListStreamer)
		If Me.SmallIcons.Images.Count = 0 Then Me.SmallIcons.Images.AddStrip(New System.Drawing.Bitmap(3 * Me.SmallIcons.ImageSize.Width, Me.SmallIcons.ImageSize.Height))
		Me.SmallIcons.TransparentColor = System.Drawing.Color.Magenta
		Me.SmallIcons.Images.SetKeyName(0, StringTable.GetString(-1732831270))
		Me.SmallIcons.Images.SetKeyName(1, StringTable.GetString(-1732831289))
		Me.SmallIcons.Images.SetKeyName(2, StringTable.GetString(-1732832209))
		'
		'MainToolbar
		'
		Me.MainToolbar.ImageScalingSize = New System.Drawing.Size(48, 48)
		Me.MainToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenSplitButton, Me.FirstButton, Me.ToggleButton, Me.HistoryDropDown, Me.FirstSeparator, Me.OpenButton, Me.SecondSeparator, Me.ReloadButton, Me.InfoLabel})
		Me.MainToolbar.Location = New System.Drawing.Point(0, 0)
		Me.MainToolbar.Name = StringTable.GetString(-1732832234)
		Me.MainToolbar.Size = New System.Drawing.Size(784, 70)
		Me.MainToolbar.TabIndex = 3
		Me.MainToolbar.Text = StringTable.GetString(-1732832250)
		'
		'OpenSplitButton
		'
		Me.OpenSplitButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenFileMenuItem, Me.RecentMenuItem, Me.ThirdSeparator, Me.CloseMenuItem})
		Me.OpenSplitButton.Image = CType(resources.GetObject(StringTable.GetString(-1732832137)), System.Drawing.Image)
		Me.OpenSplitButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.OpenSplitButton.Name = StringTable.GetString(-1732832160)
		Me.OpenSplitButton.Size = New System.Drawing.Size(64, 67)
		Me.OpenSplitButton.Text = StringTable.GetString(-1732832173)
		Me.OpenSplitButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'OpenFileMenuItem
		'
		Me.OpenFileMenuItem.Name = StringTable.GetString(-1732832185)
		Me.OpenFileMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
		Me.OpenFileMenuItem.Size = New System.Drawing.Size(256, 22)
		Me.OpenFileMenuItem.Text = StringTable.GetString(-1732832076)
		'
		'RecentMenuItem
		'
		Me.RecentMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsMenuItem, Me.HelpMenuItem, Me.QuitMenuItem})
		Me.RecentMenuItem.Name = StringTable.GetString(-1732832099)
		Me.RecentMenuItem.Size = New System.Drawing.Size(256, 22)
		Me.RecentMenuItem.Text = StringTable.GetString(-1732832120)
		'
		'SettingsMenuItem
		'
		Me.SettingsMenuItem.Name = StringTable.GetString(-1732832016)
		Me.SettingsMenuItem.Size = New System.Drawing.Size(203, 22)
		Me.SettingsMenuItem.Text = StringTable.GetString(-1732832032)
		'
		'HelpMenuItem
		'
		Me.HelpMenuItem.Name = StringTable.GetString(-1732832064)
		Me.HelpMenuItem.Size = New System.Drawing.Size(203, 22)
		Me.HelpMenuItem.Text = StringTable.GetString(-1732831952)
		'
		'QuitMenuItem
		'
		Me.QuitMenuItem.Name = StringTable.GetString(-1732831976)
		Me.QuitMenuItem.Size = New System.Drawing.Size(203, 22)
		Me.QuitMenuItem.Text = StringTable.GetString(-1732831991)
		'
		'ThirdSeparator
		'
		Me.ThirdSeparator.Name = StringTable.GetString(-1732831877)
		Me.ThirdSeparator.Size = New System.Drawing.Size(253, 6)
		'
		'CloseMenuItem
		'
		Me.CloseMenuItem.Name = StringTable.GetString(-1732831904)
		Me.CloseMenuItem.Size = New System.Drawing.Size(256, 22)
		Me.CloseMenuItem.Text = StringTable.GetString(-1732831921)
		'
		'FirstButton
		'
		Me.FirstButton.Enabled = False
		Me.FirstButton.Image = CType(resources.GetObject(StringTable.GetString(-1732831833)), System.Drawing.Image)
		Me.FirstButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.FirstButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.FirstButton.Name = StringTable.GetString(-1732831856)
		Me.FirstButton.Size = New System.Drawing.Size(52, 67)
		Me.FirstButton.Text = StringTable.GetString(-1732831869)
		Me.FirstButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'ToggleButton
		'
		Me.ToggleButton.Enabled = False
		Me.ToggleButton.Image = CType(resources.GetObject(StringTable.GetString(-1732831753)), System.Drawing.Image)
		Me.ToggleButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.ToggleButton.Name = StringTable.GetString(-1732831782)
		Me.ToggleButton.Size = New System.Drawing.Size(52, 67)
		Me.ToggleButton.Text = StringTable.GetString(-1732831801)
		Me.ToggleButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'HistoryDropDown
		'
		Me.HistoryDropDown.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyMenuItem, Me.PasteMenuItem, Me.AboutMenuItem})
		Me.HistoryDropDown.Enabled = False
		Me.HistoryDropDown.Image = CType(resources.GetObject(StringTable.GetString(-1732832709)), System.Drawing.Image)
		Me.HistoryDropDown.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.HistoryDropDown.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.HistoryDropDown.Name = StringTable.GetString(-1732832734)
		Me.HistoryDropDown.Size = New System.Drawing.Size(61, 67)
		Me.HistoryDropDown.Text = StringTable.GetString(-1732832749)
		Me.HistoryDropDown.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'CopyMenuItem
		'
		Me.CopyMenuItem.Name = StringTable.GetString(-1732832762)
		Me.CopyMenuItem.Size = New System.Drawing.Size(207, 22)
		Me.CopyMenuItem.Text = StringTable.GetString(-1732832652)
		'
		'PasteMenuItem
		'
		Me.PasteMenuItem.Name = StringTable.GetString(-1732832670)
		Me.PasteMenuItem.Size = New System.Drawing.Size(207, 22)
		Me.PasteMenuItem.Text = StringTable.GetString(-1732832686)
		'
		'AboutMenuItem
		'
		Me.AboutMenuItem.Name = StringTable.GetString(-1732832702)
		Me.AboutMenuItem.Size = New System.Drawing.Size(207, 22)
		Me.AboutMenuItem.Text = StringTable.GetString(-1732832587)
		'
		'FirstSeparator
		'
		Me.FirstSeparator.Name = StringTable.GetString(-1732832621)
		Me.FirstSeparator.Size = New System.Drawing.Size(6, 70)
		'
		'OpenButton
		'
		Me.OpenButton.Image = CType(resources.GetObject(StringTable.GetString(-1732832519)), System.Drawing.Image)
		Me.OpenButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.OpenButton.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.OpenButton.Name = StringTable.GetString(-1732832539)
		Me.OpenButton.Size = New System.Drawing.Size(52, 67)
		Me.OpenButton.Text = StringTable.GetString(-1732832553)
		Me.OpenButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'SecondSeparator
		'
		Me.SecondSeparator.Name = StringTable.GetString(-1732832566)
		Me.SecondSeparator.Size = New System.Drawing.Size(6, 70)
		'
		'ReloadButton
		'
		Me.ReloadButton.Image = CType(resources.GetObject(StringTable.GetString(-1732832464)), System.Drawing.Image)
		Me.ReloadButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.ReloadButton.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.ReloadButton.Name = StringTable.GetString(-1732832481)
		Me.ReloadButton.Size = New System.Drawing.Size(54, 67)
		Me.ReloadButton.Text = StringTable.GetString(-1732832496)
		Me.ReloadButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		'
		'InfoLabel
		'
		Me.InfoLabel.Name = StringTable.GetString(-1732832509)
		Me.InfoLabel.Padding = New System.Windows.Forms.Padding(30, 0, 30, 0)
		Me.InfoLabel.Size = New System.Drawing.Size(164, 67)
		Me.InfoLabel.Text = StringTable.GetString(-1732832405)
		Me.InfoLabel.Visible = False
		'
		'StatusBar
		'
		Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.ProgressBar})
		Me.StatusBar.Location = New System.Drawing.Point(0, 440)
		Me.StatusBar.Name = StringTable.GetString(-1732832432)
		Me.StatusBar.Size = New System.Drawing.Size(784, 22)
		Me.StatusBar.TabIndex = 4
		Me.StatusBar.Text = StringTable.GetString(-1732832432)
		'
		'StatusLabel
		'
		Me.StatusLabel.Name = StringTable.GetString(-1732832321)
		Me.StatusLabel.Size = New System.Drawing.Size(59, 17)
		Me.StatusLabel.Text = StringTable.GetString(-1732832339)
		'
		'ProgressBar
		'
		Me.ProgressBar.Maximum = 1000
		Me.ProgressBar.Name = StringTable.GetString(-1732832358)
		Me.ProgressBar.Size = New System.Drawing.Size(100, 16)
		Me.ProgressBar.Visible = False
		'
		'RefreshTimer
		'
		Me.RefreshTimer.Enabled = True
		Me.RefreshTimer.Interval = 1000
		'
		'FolderDialog
		'
		Me.FolderDialog.RootFolder = System.Environment.SpecialFolder.MyComputer
		'
		'OpenFilesDialog
		'
		Me.OpenFilesDialog.AddExtension = False
		Me.OpenFilesDialog.Filter = dialogfilter(StringTable.GetString(-1732832371))
		Me.OpenFilesDialog.FilterIndex = 2
		Me.OpenFilesDialog.Multiselect = True
		Me.OpenFilesDialog.ReadOnlyChecked = True
		Me.OpenFilesDialog.RestoreDirectory = True
		Me.OpenFilesDialog.Title = StringTable.GetString(-1732833229)
		'
		'SaveFileDialog
		'
		Me.SaveFileDialog.DefaultExt = StringTable.GetString(-1732833258)
		Me.SaveFileDialog.Filter = dialogfilter(StringTable.GetString(-1732833268))
		Me.SaveFileDialog.FilterIndex = 0
		Me.SaveFileDialog.RestoreDirectory = True
		'
		'ExportFileDialog
		'
		Me.ExportFileDialog.AddExtension = False
		Me.ExportFileDialog.Filter = dialogfilter(StringTable.GetString(-1732833182))
		Me.ExportFileDialog.RestoreDirectory = True
		Me.ExportFileDialog.Title = StringTable.GetString(-1732833208)
		'
		'ImportFileDialog
		'
		Me.ImportFileDialog.Filter = dialogfilter(StringTable.GetString(-1732833101))
		Me.ImportFileDialog.Title = StringTable.GetString(-1732833131)
		'
		'ViewTabs
		'
		Me.ViewTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ViewTabs.Controls.Add(Me.StartTab)
		Me.ViewTabs.Controls.Add(Me.BrowseTab)
		Me.ViewTabs.Location = New System.Drawing.Point(0, 70)
		Me.ViewTabs.Name = StringTable.GetString(-1732833045)
		Me.ViewTabs.SelectedIndex = 0
		Me.ViewTabs.Size = New System.Drawing.Size(784, 367)
		Me.ViewTabs.TabIndex = 1
		'
		'StartTab
		'
		Me.StartTab.Controls.Add(Me.TileLayout)
		Me.StartTab.Location = New System.Drawing.Point(4, 22)
		Me.StartTab.Name = StringTable.GetString(-1732833064)
		Me.StartTab.Padding = New System.Windows.Forms.Padding(3)
		Me.StartTab.Size = New System.Drawing.Size(776, 341)
		Me.StartTab.TabIndex = 0
		Me.StartTab.Text = StringTable.GetString(-1732833081)
		Me.StartTab.UseVisualStyleBackColor = True
		'
		'TileLayout
		'
		Me.TileLayout.ColumnCount = 1
		Me.TileLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TileLayout.Controls.Add(Me.TileView, 0, 0)
		Me.TileLayout.Controls.Add(Me.LinkLabel, 0, 1)
		Me.TileLayout.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TileLayout.Location = New System.Drawing.Point(3, 3)
		Me.TileLayout.Name = StringTable.GetString(-1732813616)
		Me.TileLayout.RowCount = 2
		Me.TileLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TileLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
		Me.TileLayout.Size = New System.Drawing.Size(770, 335)
		Me.TileLayout.TabIndex = 1
		'
		'TileView
		'
		Me.TileView.BackColor = System.Drawing.SystemColors.Window
		Me.TileView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.TitleHeader, Me.KindHeader})
		Me.TileView.Dock = System.Windows.Forms.DockStyle.Fill
		ListViewGroup1.Header = StringTable.GetString(-1732835053)
		ListViewGroup1.Name = StringTable.GetString(-1732832970)
		ListViewGroup2.Header = StringTable.GetString(-1732835065)
		ListViewGroup2.Name = StringTable.GetString(-1732832985)
		ListViewGroup3.Header = StringTable.GetString(-1732834949)
		ListViewGroup3.Name = StringTable.GetString(-1732833004)
		ListViewGroup4.Header = StringTable.GetString(-1732834978)
		ListViewGroup4.Name = StringTable.GetString(-1732832899)
		ListViewGroup5.Header = StringTable.GetString(-1732834987)
		ListViewGroup5.Name = StringTable.GetString(-1732832915)
		ListViewGroup6.Header = StringTable.GetString(-1732834883)
		ListViewGroup6.Name = StringTable.GetString(-1732832939)
		ListViewGroup7.Header = StringTable.GetString(-1732834911)
		ListViewGroup7.Name = StringTable.GetString(-1732832836)
		ListViewGroup8.Header = StringTable.GetString(-1732834941)
		ListViewGroup8.Name = StringTable.GetString(-1732832860)
		ListViewGroup9.Header = StringTable.GetString(-1732834836)
		ListViewGroup9.Name = StringTable.GetString(-1732832877)
		ListViewGroup10.Header = StringTable.GetString(-1732834865)
		ListViewGroup10.Name = StringTable.GetString(-1732832773)
		ListViewGroup11.Header = StringTable.GetString(-1732831697)
		ListViewGroup11.Name = StringTable.GetString(-1732832797)
		ListViewGroup12.Header = StringTable.GetString(-1732831738)
		ListViewGroup12.Name = StringTable.GetString(-1732832821)
		ListViewGroup13.Header = StringTable.GetString(-1732831628)
		ListViewGroup13.Name = StringTable.GetString(-1732829638)
		ListViewGroup14.Header = StringTable.GetString(-1732831654)
		ListViewGroup14.Name = StringTable.GetString(-1732829665)
		ListViewGroup15.Header = StringTable.GetString(-1732831675)
		ListViewGroup15.Name = StringTable.GetString(-1732829685)
		Me.TileView.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2, ListViewGroup3, ListViewGroup4, ListViewGroup5, ListViewGroup6, ListViewGroup7, ListViewGroup8, ListViewGroup9, ListViewGroup10, ListViewGroup11, ListViewGroup12, ListViewGroup13, ListViewGroup14, ListViewGroup15})
		Me.TileView.HideSelection = False
		Me.TileView.LargeImageList = Me.LargeIcons
		Me.TileView.Location = New System.Drawing.Point(3, 3)
		Me.TileView.MultiSelect = False
		Me.TileView.Name = StringTable.GetString(-1732829575)
		Me.TileView.ShowItemToolTips = True
		Me.TileView.Size = New System.Drawing.Size(764, 294)
		Me.TileView.TabIndex = 0
		Me.TileView.UseCompatibleStateImageBehavior = False
		Me.TileView.View = System.Windows.Forms.View.Tile
		'
		'TitleHeader
		'
		Me.TitleHeader.Text = StringTable.GetString(-1732829595)
		'
		'KindHeader
		'
		Me.KindHeader.Text = StringTable.GetString(-1732829608)
		'
		'LinkLabel
		'
		Me.LinkLabel.AutoSize = True
		Me.LinkLabel.Cursor = System.Windows.Forms.Cursors.Hand
		Me.LinkLabel.Dock = System.Windows.Forms.DockStyle.Fill
		Me.LinkLabel.Font = New System.Drawing.Font(StringTable.GetString(-1732813008), 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
		Me.LinkLabel.ForeColor = System.Drawing.Color.Blue
		Me.LinkLabel.Location = New System.Drawing.Point(3, 300)
		Me.LinkLabel.Name = StringTable.GetString(-1732829618)
		Me.LinkLabel.Padding = New System.Windows.Forms.Padding(10)
		Me.LinkLabel.Size = New System.Drawing.Size(764, 35)
		Me.LinkLabel.TabIndex = 1
		Me.LinkLabel.Text = StringTable.GetString(-1732829510)
		Me.LinkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'BrowseTab
		'
		Me.BrowseTab.Controls.Add(Me.MainSplit)
		Me.BrowseTab.Location = New System.Drawing.Point(4, 22)
		Me.BrowseTab.Name = StringTable.GetString(-1732829446)
		Me.BrowseTab.Padding = New System.Windows.Forms.Padding(3)
		Me.BrowseTab.Size = New System.Drawing.Size(776, 341)
		Me.BrowseTab.TabIndex = 1
		Me.BrowseTab.Text = StringTable.GetString(-1732829464)
		Me.BrowseTab.UseVisualStyleBackColor = True
		'
		'MainSplit
		'
		Me.MainSplit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.MainSplit.Dock = System.Windows.Forms.DockStyle.Fill
		Me.MainSplit.Location = New System.Drawing.Point(3, 3)
		Me.MainSplit.Name = StringTable.GetString(-1732829477)
		'
		'MainSplit.Panel1
		'
		Me.MainSplit.Panel1.Controls.Add(Me.PreviewToolbar)
		Me.MainSplit.Panel1.Controls.Add(Me.FolderTree)
		'
		'MainSplit.Panel2
		'
		Me.MainSplit.Panel2.Controls.Add(Me.BodySplit)
		Me.MainSplit.Size = New System.Drawing.Size(770, 335)
		Me.MainSplit.SplitterDistance = 255
		Me.MainSplit.TabIndex = 0
		'
		'PreviewToolbar
		'
		Me.PreviewToolbar.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.PreviewToolbar.ImageScalingSize = New System.Drawing.Size(32, 32)
		Me.PreviewToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PreviousButton, Me.AddButton, Me.RemoveButton, Me.NextButton})
		Me.PreviewToolbar.Location = New System.Drawing.Point(0, 294)
		Me.PreviewToolbar.Name = StringTable.GetString(-1732829499)
		Me.PreviewToolbar.Size = New System.Drawing.Size(253, 39)
		Me.PreviewToolbar.TabIndex = 1
		'
		'PreviousButton
		'
		Me.PreviousButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.PreviousButton.Image = CType(resources.GetObject(StringTable.GetString(-1732829393)), System.Drawing.Image)
		Me.PreviousButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.PreviousButton.Name = StringTable.GetString(-1732829417)
		Me.PreviousButton.Size = New System.Drawing.Size(36, 36)
		Me.PreviousButton.Text = StringTable.GetString(-1732829435)
		'
		'AddButton
		'
		Me.AddButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.AddButton.Image = CType(resources.GetObject(StringTable.GetString(-1732829327)), System.Drawing.Image)
		Me.AddButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.AddButton.Name = StringTable.GetString(-1732829349)
		Me.AddButton.Size = New System.Drawing.Size(36, 36)
		Me.AddButton.Text = StringTable.GetString(-1732829365)
		'
		'RemoveButton
		'
		Me.RemoveButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.RemoveButton.Enabled = False
		Me.RemoveButton.Image = CType(resources.GetObject(StringTable.GetString(-1732829250)), System.Drawing.Image)
		Me.RemoveButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.RemoveButton.Name = StringTable.GetString(-1732829273)
		Me.RemoveButton.Size = New System.Drawing.Size(36, 36)
		Me.RemoveButton.Text = StringTable.GetString(-1732829294)
		'
		'NextButton
		'
		Me.NextButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.NextButton.Image = CType(resources.GetObject(StringTable.GetString(-1732829191)), System.Drawing.Image)
		Me.NextButton.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.NextButton.Name = StringTable.GetString(-1732829215)
		Me.NextButton.Size = New System.Drawing.Size(36, 36)
		Me.NextButton.Text = StringTable.GetString(-1732829233)
		'
		'FolderTree
		'
		Me.FolderTree.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.FolderTree.HideSelection = False
		Me.FolderTree.ImageIndex = 0
		Me.FolderTree.ImageList = Me.SmallIcons
		Me.FolderTree.Location = New System.Drawing.Point(0, 0)
		Me.FolderTree.Name = StringTable.GetString(-1732830145)
		Me.FolderTree.SelectedImageIndex = 0
		Me.FolderTree.Size = New System.Drawing.Size(253, 291)
		Me.FolderTree.TabIndex = 0
		'
		'BodySplit
		'
		Me.BodySplit.BackColor = System.Drawing.Color.Transparent
		Me.BodySplit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.BodySplit.Dock = System.Windows.Forms.DockStyle.Fill
		Me.BodySplit.Location = New System.Drawing.Point(0, 0)
		Me.BodySplit.Name = StringTable.GetString(-1732830167)
		Me.BodySplit.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'BodySplit.Panel1
		'
		Me.BodySplit.Panel1.Controls.Add(Me.PathLabel)
		Me.BodySplit.Panel1.Controls.Add(Me.FileList)
		'
		'BodySplit.Panel2
		'
		Me.BodySplit.Panel2.Controls.Add(Me.ContentTabs)
		Me.BodySplit.Size = New System.Drawing.Size(511, 335)
		Me.BodySplit.SplitterDistance = 151
		Me.BodySplit.TabIndex = 0
		'
		'PathLabel
		'
		Me.PathLabel.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.PathLabel.Location = New System.Drawing.Point(0, 126)
		Me.PathLabel.Name = StringTable.GetString(-1732830189)
		Me.PathLabel.Size = New System.Drawing.Size(509, 23)
		Me.PathLabel.TabIndex = 1
		Me.PathLabel.Text = StringTable.GetString(-1732830084)
		Me.PathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'FileList
		'
		Me.FileList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.FileList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameHeader, Me.DetailHeader, Me.SizeHeader, Me.ModifiedHeader})
		Me.FileList.FullRowSelect = True
		Me.FileList.HideSelection = False
		Me.FileList.Location = New System.Drawing.Point(0, 0)
		Me.FileList.Name = StringTable.GetString(-1732830106)
		Me.FileList.Size = New System.Drawing.Size(509, 123)
		Me.FileList.Sorting = System.Windows.Forms.SortOrder.Ascending
		Me.FileList.TabIndex = 0
		Me.FileList.UseCompatibleStateImageBehavior = False
		Me.FileList.View = System.Windows.Forms.View.Details
		Me.FileList.VirtualMode = True
		'
		'NameHeader
		'
		Me.NameHeader.Text = StringTable.GetString(-1732815436)
		Me.NameHeader.Width = 250
		'
		'DetailHeader
		'
		Me.DetailHeader.Text = StringTable.GetString(-1732830126)
		Me.DetailHeader.Width = 100
		'
		'SizeHeader
		'
		Me.SizeHeader.DisplayIndex = 3
		Me.SizeHeader.Text = StringTable.GetString(-1732830135)
		'
		'ModifiedHeader
		'
		Me.ModifiedHeader.DisplayIndex = 2
		Me.ModifiedHeader.Text = StringTable.GetString(-1732830022)
		Me.ModifiedHeader.Width = 100
		'
		'ContentTabs
		'
		Me.ContentTabs.Controls.Add(Me.ImageTab)
		Me.ContentTabs.Controls.Add(Me.TextTab)
		Me.ContentTabs.Controls.Add(Me.MessageTab)
		Me.ContentTabs.Controls.Add(Me.LogTab)
		Me.ContentTabs.Dock = System.Windows.Forms.DockStyle.Fill
		Me.ContentTabs.Location = New System.Drawing.Point(0, 0)
		Me.ContentTabs.Name = StringTable.GetString(-1732830042)
		Me.ContentTabs.SelectedIndex = 0
		Me.ContentTabs.Size = New System.Drawing.Size(509, 178)
		Me.ContentTabs.TabIndex = 0
		'
		'ImageTab
		'
		Me.ImageTab.Controls.Add(Me.PreviewImage)
		Me.ImageTab.Location = New System.Drawing.Point(4, 22)
		Me.ImageTab.Name = StringTable.GetString(-1732830066)
		Me.ImageTab.Padding = New System.Windows.Forms.Padding(3)
		Me.ImageTab.Size = New System.Drawing.Size(501, 152)
		Me.ImageTab.TabIndex = 0
		Me.ImageTab.Text = StringTable.GetString(-1732829960)
		Me.ImageTab.UseVisualStyleBackColor = True
		'
		'PreviewImage
		'
		Me.PreviewImage.Dock = System.Windows.Forms.DockStyle.Fill
		Me.PreviewImage.Location = New System.Drawing.Point(3, 3)
		Me.PreviewImage.Name = StringTable.GetString(-1732829972)
		Me.PreviewImage.Size = New System.Drawing.Size(495, 146)
		Me.PreviewImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.PreviewImage.TabIndex = 0
		Me.PreviewImage.TabStop = False
		'
		'TextTab
		'
		Me.TextTab.Controls.Add(Me.WarningLabel)
		Me.TextTab.Controls.Add(Me.TextPreview)
		Me.TextTab.Location = New System.Drawing.Point(4, 22)
		Me.TextTab.Name = StringTable.GetString(-1732829996)
		Me.TextTab.Padding = New System.Windows.Forms.Padding(3)
		Me.TextTab.Size = New System.Drawing.Size(501, 152)
		Me.TextTab.TabIndex = 1
		Me.TextTab.Text = StringTable.GetString(-1732830015)
		Me.TextTab.UseVisualStyleBackColor = True
		'
		'WarningLabel
		'
		Me.WarningLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.WarningLabel.AutoSize = True
		Me.WarningLabel.ForeColor = System.Drawing.Color.Red
		Me.WarningLabel.Location = New System.Drawing.Point(6, 138)
		Me.WarningLabel.Name = StringTable.GetString(-1732829903)
		Me.WarningLabel.Size = New System.Drawing.Size(261, 13)
		Me.WarningLabel.TabIndex = 1
		Me.WarningLabel.Text = StringTable.GetString(-1732829927)
		Me.WarningLabel.Visible = False
		'
		'TextPreview
		'
		Me.TextPreview.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TextPreview.Location = New System.Drawing.Point(3, 3)
		Me.TextPreview.Name = StringTable.GetString(-1732829848)
		Me.TextPreview.ReadOnly = True
		Me.TextPreview.Size = New System.Drawing.Size(495, 146)
		Me.TextPreview.TabIndex = 0
		Me.TextPreview.Text = ""
		'
		'MessageTab
		'
		Me.MessageTab.Controls.Add(Me.MessageLabel)
		Me.MessageTab.Location = New System.Drawing.Point(4, 22)
		Me.MessageTab.Name = StringTable.GetString(-1732829870)
		Me.MessageTab.Padding = New System.Windows.Forms.Padding(3)
		Me.MessageTab.Size = New System.Drawing.Size(501, 152)
		Me.MessageTab.TabIndex = 2
		Me.MessageTab.Text = StringTable.GetString(-1732829887)
		Me.MessageTab.UseVisualStyleBackColor = True
		'
		'MessageLabel
		'
		Me.MessageLabel.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.MessageLabel.AutoSize = True
		Me.MessageLabel.Location = New System.Drawing.Point(233, 71)
		Me.MessageLabel.Name = StringTable.GetString(-1732829788)
		Me.MessageLabel.Size = New System.Drawing.Size(39, 13)
		Me.MessageLabel.TabIndex = 0
		Me.MessageLabel.Text = StringTable.GetString(-1732813033)
		Me.MessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'LogTab
		'
		Me.LogTab.Controls.Add(Me.HexPreview)
		Me.LogTab.Location = New System.Drawing.Point(4, 22)
		Me.LogTab.Name = StringTable.GetString(-1732829813)
		Me.LogTab.Padding = New System.Windows.Forms.Padding(3)
		Me.LogTab.Size = New System.Drawing.Size(501, 152)
		Me.LogTab.TabIndex = 4
		Me.LogTab.Tag = StringTable.GetString(-1732829709)
		Me.LogTab.Text = StringTable.GetString(-1732830676)
		Me.LogTab.UseVisualStyleBackColor = True
		'
		'HexPreview
		'
		Me.HexPreview.Dock = System.Windows.Forms.DockStyle.Fill
		Me.HexPreview.Location = New System.Drawing.Point(3, 3)
		Me.HexPreview.MaxLength = 6291456
		Me.HexPreview.Multiline = True
		Me.HexPreview.Name = StringTable.GetString(-1732830692)
		Me.HexPreview.ReadOnly = True
		Me.HexPreview.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.HexPreview.Size = New System.Drawing.Size(495, 146)
		Me.HexPreview.TabIndex = 0
		Me.HexPreview.WordWrap = False
		'
		'MainForm2
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(784, 462)
		Me.Controls.Add(Me.StatusBar)
		Me.Controls.Add(Me.MainToolbar)
		Me.Controls.Add(Me.ViewTabs)
		Me.Icon = CType(resources.GetObject(StringTable.GetString(-1732813558)), System.Drawing.Icon)
		Me.MinimumSize = New System.Drawing.Size(400, 400)
		Me.Name = StringTable.GetString(-1732830716)
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = StringTable.GetString(-1732830602)
		Me.MainToolbar.ResumeLayout(False)
		Me.MainToolbar.PerformLayout()
		Me.StatusBar.ResumeLayout(False)
		Me.StatusBar.PerformLayout()
		Me.ViewTabs.ResumeLayout(False)
		Me.StartTab.ResumeLayout(False)
		Me.TileLayout.ResumeLayout(False)
		Me.TileLayout.PerformLayout()
		Me.BrowseTab.ResumeLayout(False)
		Me.MainSplit.Panel1.ResumeLayout(False)
		Me.MainSplit.Panel1.PerformLayout()
		Me.MainSplit.Panel2.ResumeLayout(False)
		Me.MainSplit.ResumeLayout(False)
		Me.PreviewToolbar.ResumeLayout(False)
		Me.PreviewToolbar.PerformLayout()
		Me.BodySplit.Panel1.ResumeLayout(False)
		Me.BodySplit.Panel2.ResumeLayout(False)
		Me.BodySplit.ResumeLayout(False)
		Me.ContentTabs.ResumeLayout(False)
		Me.ImageTab.ResumeLayout(False)
		CType(Me.PreviewImage, System.ComponentModel.ISupportInitialize).EndInit()
		Me.TextTab.ResumeLayout(False)
		Me.TextTab.PerformLayout()
		Me.MessageTab.ResumeLayout(False)
		Me.MessageTab.PerformLayout()
		Me.LogTab.ResumeLayout(False)
		Me.LogTab.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Friend WithEvents StartTab As System.Windows.Forms.TabPage
	Friend WithEvents BrowseTab As System.Windows.Forms.TabPage
	Friend WithEvents TileView As System.Windows.Forms.ListView
	Friend WithEvents LargeIcons As System.Windows.Forms.ImageList
	Friend WithEvents MainSplit As System.Windows.Forms.SplitContainer
	Friend WithEvents BodySplit As System.Windows.Forms.SplitContainer
	Friend WithEvents FolderTree As System.Windows.Forms.TreeView
	Friend WithEvents FileList As VirtualListView
	Friend WithEvents NameHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents DetailHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents ContentTabs As System.Windows.Forms.TabControl
	Friend WithEvents ImageTab As System.Windows.Forms.TabPage
	Friend WithEvents TextTab As System.Windows.Forms.TabPage
	Friend WithEvents PreviewImage As System.Windows.Forms.PictureBox
	Friend WithEvents MessageTab As System.Windows.Forms.TabPage
	Friend WithEvents MessageLabel As System.Windows.Forms.Label
	Friend WithEvents MainToolbar As System.Windows.Forms.ToolStrip
	Friend WithEvents FirstSeparator As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents OpenButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents OpenSplitButton As System.Windows.Forms.ToolStripSplitButton
	Friend WithEvents OpenFileMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents FirstButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
	Friend WithEvents RefreshTimer As System.Windows.Forms.Timer
	Friend WithEvents FolderDialog As System.Windows.Forms.FolderBrowserDialog
	Friend WithEvents SecondSeparator As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents ModifiedHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents RecentMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents OpenFilesDialog As System.Windows.Forms.OpenFileDialog
	Friend WithEvents LogTab As System.Windows.Forms.TabPage
	Friend WithEvents ReloadButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents IdleTimer As System.Windows.Forms.Timer
	Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
	Friend WithEvents HistoryDropDown As System.Windows.Forms.ToolStripDropDownButton
	Friend WithEvents CopyMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents PasteMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ExportFileDialog As System.Windows.Forms.SaveFileDialog
	Friend WithEvents SmallIcons As System.Windows.Forms.ImageList
	Friend WithEvents PathLabel As System.Windows.Forms.Label
	Friend WithEvents AboutMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ProgressTimer As System.Windows.Forms.Timer
	Friend WithEvents TextPreview As System.Windows.Forms.RichTextBox
	Friend WithEvents SizeHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents HexPreview As System.Windows.Forms.TextBox
	Friend WithEvents PreviewToolbar As System.Windows.Forms.ToolStrip
	Friend WithEvents AddButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents PreviousButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents RemoveButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents NextButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents TitleHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents KindHeader As System.Windows.Forms.ColumnHeader
	Friend WithEvents StatusLabel As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents ProgressBar As System.Windows.Forms.ToolStripProgressBar
	Friend WithEvents WarningLabel As System.Windows.Forms.Label
	Friend WithEvents ThirdSeparator As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents CloseMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ImportFileDialog As System.Windows.Forms.OpenFileDialog
	Friend WithEvents TileLayout As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents LinkLabel As System.Windows.Forms.Label
	Friend WithEvents SettingsMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents HelpMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents QuitMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents InfoLabel As System.Windows.Forms.ToolStripLabel
	Friend WithEvents ViewTabs As SuppressingTabControl
	Friend WithEvents ToggleButton As System.Windows.Forms.ToolStripButton

End Class
