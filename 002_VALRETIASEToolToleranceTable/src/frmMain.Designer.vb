<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.ButtonAbort = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ToolBar1 = New System.Windows.Forms.ToolBar()
        Me.TBBDelete = New System.Windows.Forms.ToolBarButton()
        Me.TBBRefresh = New System.Windows.Forms.ToolBarButton()
        Me.TBBsep1 = New System.Windows.Forms.ToolBarButton()
        Me.TBBSaveBackground = New System.Windows.Forms.ToolBarButton()
        Me.TBBSaveUser = New System.Windows.Forms.ToolBarButton()
        Me.TBBRestorePrefs = New System.Windows.Forms.ToolBarButton()
        Me.ImagesToolbar = New System.Windows.Forms.ImageList(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.WindowFloat = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImagesPin = New System.Windows.Forms.ImageList(Me.components)
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.UcMain1 = New VALRETIA.SETool.ToleranceTable.UCMain()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSStatusLabelSheet = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TSStatusLabelBackgroudSheet = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonAbort
        '
        Me.ButtonAbort.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ButtonAbort.Location = New System.Drawing.Point(380, 435)
        Me.ButtonAbort.Name = "ButtonAbort"
        Me.ButtonAbort.Size = New System.Drawing.Size(75, 23)
        Me.ButtonAbort.TabIndex = 10
        Me.ButtonAbort.TabStop = False
        Me.ButtonAbort.Text = "BtnAbort"
        '
        'ButtonOK
        '
        Me.ButtonOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ButtonOK.Location = New System.Drawing.Point(299, 435)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 9
        Me.ButtonOK.TabStop = False
        Me.ButtonOK.Text = "BtnOK"
        '
        'ToolBar1
        '
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.TBBDelete, Me.TBBRefresh, Me.TBBsep1, Me.TBBSaveBackground, Me.TBBSaveUser, Me.TBBRestorePrefs})
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.ImageList = Me.ImagesToolbar
        Me.ToolBar1.Location = New System.Drawing.Point(0, 33)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(450, 44)
        Me.ToolBar1.TabIndex = 7
        Me.ToolBar1.TextAlign = System.Windows.Forms.ToolBarTextAlign.Right
        '
        'TBBDelete
        '
        Me.TBBDelete.ImageIndex = 8
        Me.TBBDelete.Name = "TBBDelete"
        Me.TBBDelete.Tag = "2"
        Me.TBBDelete.ToolTipText = "Tabelle Löschen"
        '
        'TBBRefresh
        '
        Me.TBBRefresh.ImageIndex = 4
        Me.TBBRefresh.Name = "TBBRefresh"
        Me.TBBRefresh.Tag = "1"
        Me.TBBRefresh.ToolTipText = "Aktualisieren"
        '
        'TBBsep1
        '
        Me.TBBsep1.Name = "TBBsep1"
        Me.TBBsep1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBBSaveBackground
        '
        Me.TBBSaveBackground.ImageIndex = 6
        Me.TBBSaveBackground.Name = "TBBSaveBackground"
        Me.TBBSaveBackground.Tag = "3"
        '
        'TBBSaveUser
        '
        Me.TBBSaveUser.ImageKey = "Paper_clip_blue.png"
        Me.TBBSaveUser.Name = "TBBSaveUser"
        Me.TBBSaveUser.Tag = "4"
        '
        'TBBRestorePrefs
        '
        Me.TBBRestorePrefs.ImageIndex = 9
        Me.TBBRestorePrefs.Name = "TBBRestorePrefs"
        Me.TBBRestorePrefs.Tag = "5"
        '
        'ImagesToolbar
        '
        Me.ImagesToolbar.ImageStream = CType(resources.GetObject("ImagesToolbar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesToolbar.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesToolbar.Images.SetKeyName(0, "")
        Me.ImagesToolbar.Images.SetKeyName(1, "")
        Me.ImagesToolbar.Images.SetKeyName(2, "")
        Me.ImagesToolbar.Images.SetKeyName(3, "")
        Me.ImagesToolbar.Images.SetKeyName(4, "")
        Me.ImagesToolbar.Images.SetKeyName(5, "Erase.ico")
        Me.ImagesToolbar.Images.SetKeyName(6, "SaveToBackground.png")
        Me.ImagesToolbar.Images.SetKeyName(7, "Paper_clip_blue.png")
        Me.ImagesToolbar.Images.SetKeyName(8, "eraser_48x48.png")
        Me.ImagesToolbar.Images.SetKeyName(9, "112_ArrowReturnLeft_Blue_32x32_72.png")
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(3, 435)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(291, 23)
        Me.ProgressBar1.TabIndex = 11
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WindowFloat})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(554, 32)
        Me.MenuStrip1.TabIndex = 12
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'WindowFloat
        '
        Me.WindowFloat.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.WindowFloat.Checked = True
        Me.WindowFloat.CheckOnClick = True
        Me.WindowFloat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.WindowFloat.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.WindowFloat.Image = CType(resources.GetObject("WindowFloat.Image"), System.Drawing.Image)
        Me.WindowFloat.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.WindowFloat.Name = "WindowFloat"
        Me.WindowFloat.Padding = New System.Windows.Forms.Padding(0)
        Me.WindowFloat.Size = New System.Drawing.Size(28, 28)
        Me.WindowFloat.Text = "Top"
        '
        'ImagesPin
        '
        Me.ImagesPin.ImageStream = CType(resources.GetObject("ImagesPin.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesPin.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesPin.Images.SetKeyName(0, "Pushpin_In.png")
        Me.ImagesPin.Images.SetKeyName(1, "Pushpin_out.png")
        '
        'ElementHost1
        '
        Me.ElementHost1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElementHost1.Location = New System.Drawing.Point(2, 75)
        Me.ElementHost1.Margin = New System.Windows.Forms.Padding(2)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(531, 353)
        Me.ElementHost1.TabIndex = 13
        Me.ElementHost1.Text = "ElementHost1"
        Me.ElementHost1.Child = Me.UcMain1
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSStatusLabelSheet, Me.TSStatusLabelBackgroudSheet})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 504)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(554, 37)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 14
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TSStatusLabelSheet
        '
        Me.TSStatusLabelSheet.Image = CType(resources.GetObject("TSStatusLabelSheet.Image"), System.Drawing.Image)
        Me.TSStatusLabelSheet.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.TSStatusLabelSheet.Margin = New System.Windows.Forms.Padding(3, 3, 0, 2)
        Me.TSStatusLabelSheet.Name = "TSStatusLabelSheet"
        Me.TSStatusLabelSheet.Size = New System.Drawing.Size(151, 32)
        Me.TSStatusLabelSheet.Text = "ToolStripStatusLabel1"
        '
        'TSStatusLabelBackgroudSheet
        '
        Me.TSStatusLabelBackgroudSheet.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.TSStatusLabelBackgroudSheet.Image = CType(resources.GetObject("TSStatusLabelBackgroudSheet.Image"), System.Drawing.Image)
        Me.TSStatusLabelBackgroudSheet.Margin = New System.Windows.Forms.Padding(3, 3, 0, 2)
        Me.TSStatusLabelBackgroudSheet.Name = "TSStatusLabelBackgroudSheet"
        Me.TSStatusLabelBackgroudSheet.Size = New System.Drawing.Size(151, 32)
        Me.TSStatusLabelBackgroudSheet.Text = "ToolStripStatusLabel2"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(554, 541)
        Me.ControlBox = False
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ElementHost1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.ButtonAbort)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximumSize = New System.Drawing.Size(1000, 1000)
        Me.MinimumSize = New System.Drawing.Size(400, 500)
        Me.Name = "FrmMain"
        Me.ShowInTaskbar = False
        Me.Text = "Form1"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonAbort As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents ImagesToolbar As System.Windows.Forms.ImageList
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents WindowFloat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImagesPin As System.Windows.Forms.ImageList
    Friend WithEvents TBBSaveBackground As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBBsep1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBBDelete As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBBRefresh As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBBSaveUser As System.Windows.Forms.ToolBarButton
    Friend TablePreview1 As TablePreview
    Friend WithEvents ElementHost1 As System.Windows.Forms.Integration.ElementHost
    Friend UcMain1 As UCMain
    Friend WithEvents TBBRestorePrefs As System.Windows.Forms.ToolBarButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TSStatusLabelSheet As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TSStatusLabelBackgroudSheet As System.Windows.Forms.ToolStripStatusLabel
End Class
