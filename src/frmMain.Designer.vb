Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer. Plain layout: mode buttons on the left, the two mode
    'tabs on the right, the status strip at the bottom.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        _components = New System.ComponentModel.Container()
        MenuContextStrip = New ContextMenuStrip(_components)
        OptionsMenuItem = New ToolStripMenuItem("Options...")
        MenuSeparator = New ToolStripSeparator()
        ExitMenuItem = New ToolStripMenuItem("Exit")
        MenuContextStrip.Items.AddRange(New ToolStripItem() {OptionsMenuItem, MenuSeparator, ExitMenuItem})
        InventoryColorUpdateTimer = New Timer(_components)
        FlashCountTimer = New Timer(_components) With {.Interval = 1000}

        VersionLabel = New ToolStripStatusLabel()
        CurrentShiftLabel = New ToolStripStatusLabel()
        HostStatusLabel = New ToolStripStatusLabel() With {.Spring = True}
        Rg900StatusLabel = New ToolStripStatusLabel() With {.Spring = True}
        MainStatusStrip = New StatusStrip()
        MainStatusStrip.Items.AddRange(New ToolStripItem() {VersionLabel, CurrentShiftLabel, HostStatusLabel, Rg900StatusLabel})

        ModeLabel = New Label() With {.Text = "Mode", .Location = New Point(10, 10), .Size = New Size(140, 24), .TextAlign = ContentAlignment.MiddleCenter}
        MenuInitTagButton = New Button() With {.Text = "Tag Initialization", .Location = New Point(10, 40), .Size = New Size(140, 50)}
        MenuReadTagButton = New Button() With {.Text = "Read Tags", .Location = New Point(10, 100), .Size = New Size(140, 50)}
        MenuButton = New Button() With {.Text = "Menu", .Location = New Point(10, 440), .Size = New Size(140, 40), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}

        RunNumberLabel = New Label() With {.Text = "Run #", .AutoSize = True}
        RunNumberTextBox = New TextBox() With {.Width = 200}
        ItemNumberLabel = New Label() With {.Text = "Item #", .AutoSize = True}
        ItemNumberValueLabel = New Label() With {.AutoSize = True}
        QuantityLabel = New Label() With {.Text = "Quantity", .AutoSize = True}
        QtyValueLabel = New Label() With {.AutoSize = True}
        PanelSizeLabel = New Label() With {.Text = "Panel size", .AutoSize = True}
        PanelSizeValueLabel = New Label() With {.AutoSize = True}
        Separator1Label = New Label() With {.BorderStyle = BorderStyle.Fixed3D, .Height = 2, .Dock = DockStyle.Fill}
        NextTagIdLabel = New Label() With {.Text = "Next tag", .AutoSize = True}
        NextTagIdValueLabel = New Label() With {.AutoSize = True}
        LastTagIdLabel = New Label() With {.Text = "Last tag", .AutoSize = True}
        LastTagIdValueLabel = New Label() With {.AutoSize = True}
        ResultLabel = New Label() With {.Text = "Result", .AutoSize = True}
        ResultValueLabel = New Label() With {.AutoSize = True}
        MessageValueLabel = New Label() With {.AutoSize = True}
        Separator2Label = New Label() With {.BorderStyle = BorderStyle.Fixed3D, .Height = 2, .Dock = DockStyle.Fill}
        CountStatusLabel = New Label() With {.AutoSize = True}
        TagInitStartStopButton = New Button() With {.Text = "Start / Stop", .Size = New Size(140, 40)}
        WriteTagButton = New Button() With {.Text = "Write Tag", .Size = New Size(140, 40)}

        LayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(10)}
        LayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        LayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim rows As Control()() = {
            New Control() {RunNumberLabel, RunNumberTextBox}, New Control() {ItemNumberLabel, ItemNumberValueLabel},
            New Control() {QuantityLabel, QtyValueLabel}, New Control() {PanelSizeLabel, PanelSizeValueLabel},
            New Control() {Separator1Label}, New Control() {NextTagIdLabel, NextTagIdValueLabel},
            New Control() {LastTagIdLabel, LastTagIdValueLabel}, New Control() {ResultLabel, ResultValueLabel},
            New Control() {MessageValueLabel}, New Control() {Separator2Label}, New Control() {CountStatusLabel},
            New Control() {TagInitStartStopButton, WriteTagButton}}
        For row As Integer = 0 To rows.Length - 1
            LayoutPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            For column As Integer = 0 To rows(row).Length - 1
                rows(row)(column).Margin = New Padding(3, 6, 3, 6)
                LayoutPanel.Controls.Add(rows(row)(column), column, row)
            Next
            If rows(row).Length = 1 Then LayoutPanel.SetColumnSpan(rows(row)(0), 2)
        Next

        TagIdColumnHeader = New ColumnHeader() With {.Text = "Tag ID", .Width = 260}
        DescriptionColumnHeader = New ColumnHeader() With {.Text = "Description", .Width = 200}
        CountColumnHeader = New ColumnHeader() With {.Text = "Count", .Width = 80}
        InventoryListView = New ListView() With {.View = View.Details, .FullRowSelect = True, .Location = New Point(6, 6), .Size = New Size(590, 360),
                                                 .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        InventoryListView.Columns.AddRange(New ColumnHeader() {TagIdColumnHeader, DescriptionColumnHeader, CountColumnHeader})
        ReadTagsStartStopButton = New Button() With {.Text = "Start / Stop", .Location = New Point(6, 376), .Size = New Size(140, 40), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        ClearInventoryButton = New Button() With {.Text = "Clear", .Location = New Point(156, 376), .Size = New Size(100, 40), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        ReadTagCountLabel = New Label() With {.Text = "Tags:", .Location = New Point(280, 388), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        CountLabel = New Label() With {.Text = "0", .Location = New Point(330, 388), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}

        TagInitializingTabPage = New TabPage("Tag Initialization")
        TagInitializingTabPage.Controls.Add(LayoutPanel)
        ReadTagsTabPage = New TabPage("Read Tags") With {.Size = New Size(602, 422)}
        ReadTagsTabPage.Controls.AddRange(New Control() {InventoryListView, ReadTagsStartStopButton, ClearInventoryButton, ReadTagCountLabel, CountLabel})
        ModesTabControl = New TabControl() With {.Location = New Point(160, 10), .Size = New Size(610, 470),
                                                 .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        ModesTabControl.TabPages.AddRange(New TabPage() {TagInitializingTabPage, ReadTagsTabPage})

        ClientSize = New Size(780, 512)
        Controls.AddRange(New Control() {ModeLabel, MenuInitTagButton, MenuReadTagButton, MenuButton, ModesTabControl, MainStatusStrip})
        Text = "Drawer Encoder"

        AddHandler TagInitStartStopButton.Click, AddressOf OnTagInitStartStopClick
        AddHandler ReadTagsStartStopButton.Click, AddressOf OnReadTagsStartStopClick
        AddHandler ClearInventoryButton.Click, AddressOf OnClearInventoryClick
        AddHandler MenuInitTagButton.Click, AddressOf OnModeButtonClick
        AddHandler MenuReadTagButton.Click, AddressOf OnModeButtonClick
        AddHandler MenuButton.Click, AddressOf OnMenuButtonClick
        AddHandler OptionsMenuItem.Click, AddressOf OnOptionsMenuItemClick
        AddHandler ExitMenuItem.Click, Sub() Close()
        AddHandler InventoryColorUpdateTimer.Tick, AddressOf OnInventoryColorUpdateTick
        AddHandler FlashCountTimer.Tick, AddressOf OnRefreshTick
        AddHandler ModesTabControl.Selected, AddressOf OnTabChanged
        AddHandler Load, AddressOf ApplyInitialState
        AddHandler Shown, AddressOf OnFormShown
    End Sub

    Friend WithEvents ReadTagsStartStopButton As System.Windows.Forms.Button
    Friend WithEvents WriteTagButton As System.Windows.Forms.Button
    Friend WithEvents ItemNumberLabel As System.Windows.Forms.Label
    Friend WithEvents MainStatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents Rg900StatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents NextTagIdLabel As System.Windows.Forms.Label
    Friend WithEvents TagInitStartStopButton As System.Windows.Forms.Button
    Friend WithEvents CurrentShiftLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MessageValueLabel As System.Windows.Forms.Label
    Friend WithEvents ResultLabel As System.Windows.Forms.Label
    Friend WithEvents LastTagIdLabel As System.Windows.Forms.Label
    Friend WithEvents ResultValueLabel As System.Windows.Forms.Label
    Friend WithEvents HostStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents NextTagIdValueLabel As System.Windows.Forms.Label
    Friend WithEvents LastTagIdValueLabel As System.Windows.Forms.Label
    Friend WithEvents Separator1Label As System.Windows.Forms.Label
    Friend WithEvents Separator2Label As System.Windows.Forms.Label
    Friend WithEvents PanelSizeLabel As System.Windows.Forms.Label
    Friend WithEvents QuantityLabel As System.Windows.Forms.Label
    Friend WithEvents CountLabel As System.Windows.Forms.Label
    Friend WithEvents CountStatusLabel As System.Windows.Forms.Label
    Friend WithEvents ClearInventoryButton As System.Windows.Forms.Button
    Friend WithEvents InventoryColorUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents ModesTabControl As System.Windows.Forms.TabControl
    Friend WithEvents TagInitializingTabPage As System.Windows.Forms.TabPage
    Friend WithEvents ReadTagsTabPage As System.Windows.Forms.TabPage
    Friend WithEvents InventoryListView As System.Windows.Forms.ListView
    Friend WithEvents TagIdColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents CountColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents LayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MenuInitTagButton As System.Windows.Forms.Button
    Friend WithEvents MenuReadTagButton As System.Windows.Forms.Button
    Friend WithEvents VersionLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuButton As System.Windows.Forms.Button
    Friend WithEvents MenuContextStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OptionsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DescriptionColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents FlashCountTimer As System.Windows.Forms.Timer
    Friend WithEvents PanelSizeValueLabel As System.Windows.Forms.Label
    Friend WithEvents QtyValueLabel As System.Windows.Forms.Label
    Friend WithEvents ItemNumberValueLabel As System.Windows.Forms.Label
    Friend WithEvents RunNumberLabel As System.Windows.Forms.Label
    Friend WithEvents RunNumberTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReadTagCountLabel As System.Windows.Forms.Label
    Friend WithEvents ModeLabel As System.Windows.Forms.Label
End Class
