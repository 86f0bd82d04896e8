<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
   Inherits System.Windows.Forms.Form

   'Form overrides dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   'Required by the Windows Form Designer
   Private components As System.ComponentModel.IContainer

   'NOTE: The following procedure is required by the Windows Form Designer
   'It can be modified using the Windows Form Designer.  
   'Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()>
   Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
      Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
      Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuFileImport = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuFileExport = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuSep1 = New System.Windows.Forms.ToolStripSeparator()
      Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicense = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicenseAdd = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicenseAddFromClipboard = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicenseRemove = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicenseLock = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuLicenseReset = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuSep2 = New System.Windows.Forms.ToolStripSeparator()
      Me.mnuLicenseAllowCheckout = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuNetwork = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuNetworkSetListenerIPAddress = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuNetworkSetListenerPortNumber = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuViewEvnoLio = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuViewStickFont = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuViewStickFontEditor = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuViewSketchNC = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuSep3 = New System.Windows.Forms.ToolStripSeparator()
      Me.mnuViewRefresh = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuHelpFile = New System.Windows.Forms.ToolStripMenuItem()
      Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
      Me.lvKeys = New System.Windows.Forms.ListView()
      Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
      Me.sBar = New System.Windows.Forms.StatusStrip()
      Me.stListener = New System.Windows.Forms.ToolStripStatusLabel()
      Me.stStatus = New System.Windows.Forms.ToolStripStatusLabel()
      Me.stMsg = New System.Windows.Forms.ToolStripStatusLabel()
      Me.TimerRefresh = New System.Windows.Forms.Timer(Me.components)
      Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
      Me.tmrElapsedTimeUpdate = New System.Windows.Forms.Timer(Me.components)
      Me.tmrUIUpdateCheck = New System.Windows.Forms.Timer(Me.components)
      Me.MenuStrip1.SuspendLayout()
      Me.sBar.SuspendLayout()
      Me.SuspendLayout()
      '
      'MenuStrip1
      '
      Me.MenuStrip1.BackColor = System.Drawing.Color.LightSteelBlue
      Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuLicense, Me.mnuNetwork, Me.mnuView, Me.mnuHelp})
      Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
      Me.MenuStrip1.Name = "MenuStrip1"
      Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
      Me.MenuStrip1.TabIndex = 0
      Me.MenuStrip1.Text = "MenuStrip1"
      '
      'mnuFile
      '
      Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileImport, Me.mnuFileExport, Me.mnuSep1, Me.mnuFileExit})
      Me.mnuFile.Name = "mnuFile"
      Me.mnuFile.Size = New System.Drawing.Size(37, 20)
      Me.mnuFile.Text = "File"
      '
      'mnuFileImport
      '
      Me.mnuFileImport.AutoSize = False
      Me.mnuFileImport.Image = CType(resources.GetObject("mnuFileImport.Image"), System.Drawing.Image)
      Me.mnuFileImport.Name = "mnuFileImport"
      Me.mnuFileImport.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
      Me.mnuFileImport.Size = New System.Drawing.Size(216, 34)
      Me.mnuFileImport.Tag = ""
      Me.mnuFileImport.Text = "Import License File"
      '
      'mnuFileExport
      '
      Me.mnuFileExport.AutoSize = False
      Me.mnuFileExport.Image = CType(resources.GetObject("mnuFileExport.Image"), System.Drawing.Image)
      Me.mnuFileExport.Name = "mnuFileExport"
      Me.mnuFileExport.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
      Me.mnuFileExport.Size = New System.Drawing.Size(216, 34)
      Me.mnuFileExport.Tag = ""
      Me.mnuFileExport.Text = "Export License File"
      '
      'mnuSep1
      '
      Me.mnuSep1.Name = "mnuSep1"
      Me.mnuSep1.Size = New System.Drawing.Size(213, 6)
      '
      'mnuFileExit
      '
      Me.mnuFileExit.AutoSize = False
      Me.mnuFileExit.Image = CType(resources.GetObject("mnuFileExit.Image"), System.Drawing.Image)
      Me.mnuFileExit.Name = "mnuFileExit"
      Me.mnuFileExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
      Me.mnuFileExit.Size = New System.Drawing.Size(216, 34)
      Me.mnuFileExit.Tag = ""
      Me.mnuFileExit.Text = "Exit"
      '
      'mnuLicense
      '
      Me.mnuLicense.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLicenseAdd, Me.mnuLicenseAddFromClipboard, Me.mnuLicenseRemove, Me.mnuLicenseLock, Me.mnuLicenseReset, Me.mnuSep2, Me.mnuLicenseAllowCheckout})
      Me.mnuLicense.Name = "mnuLicense"
      Me.mnuLicense.Size = New System.Drawing.Size(58, 20)
      Me.mnuLicense.Text = "License"
      '
      'mnuLicenseAdd
      '
      Me.mnuLicenseAdd.AutoSize = False
      Me.mnuLicenseAdd.Image = CType(resources.GetObject("mnuLicenseAdd.Image"), System.Drawing.Image)
      Me.mnuLicenseAdd.Name = "mnuLicenseAdd"
      Me.mnuLicenseAdd.ShortcutKeys = System.Windows.Forms.Keys.Insert
      Me.mnuLicenseAdd.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseAdd.Tag = ""
      Me.mnuLicenseAdd.Text = "Add License"
      '
      'mnuLicenseAddFromClipboard
      '
      Me.mnuLicenseAddFromClipboard.AutoSize = False
      Me.mnuLicenseAddFromClipboard.Image = CType(resources.GetObject("mnuLicenseAddFromClipboard.Image"), System.Drawing.Image)
      Me.mnuLicenseAddFromClipboard.Name = "mnuLicenseAddFromClipboard"
      Me.mnuLicenseAddFromClipboard.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
      Me.mnuLicenseAddFromClipboard.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseAddFromClipboard.Tag = ""
      Me.mnuLicenseAddFromClipboard.Text = "Add License from Clipboard"
      '
      'mnuLicenseRemove
      '
      Me.mnuLicenseRemove.AutoSize = False
      Me.mnuLicenseRemove.Image = CType(resources.GetObject("mnuLicenseRemove.Image"), System.Drawing.Image)
      Me.mnuLicenseRemove.Name = "mnuLicenseRemove"
      Me.mnuLicenseRemove.ShortcutKeys = System.Windows.Forms.Keys.Delete
      Me.mnuLicenseRemove.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseRemove.Tag = ""
      Me.mnuLicenseRemove.Text = "Remove License"
      '
      'mnuLicenseLock
      '
      Me.mnuLicenseLock.AutoSize = False
      Me.mnuLicenseLock.Image = CType(resources.GetObject("mnuLicenseLock.Image"), System.Drawing.Image)
      Me.mnuLicenseLock.Name = "mnuLicenseLock"
      Me.mnuLicenseLock.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
      Me.mnuLicenseLock.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseLock.Tag = ""
      Me.mnuLicenseLock.Text = "Lock License"
      '
      'mnuLicenseReset
      '
      Me.mnuLicenseReset.AutoSize = False
      Me.mnuLicenseReset.Image = CType(resources.GetObject("mnuLicenseReset.Image"), System.Drawing.Image)
      Me.mnuLicenseReset.Name = "mnuLicenseReset"
      Me.mnuLicenseReset.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
      Me.mnuLicenseReset.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseReset.Tag = ""
      Me.mnuLicenseReset.Text = "Reset License"
      '
      'mnuSep2
      '
      Me.mnuSep2.Name = "mnuSep2"
      Me.mnuSep2.Size = New System.Drawing.Size(260, 6)
      '
      'mnuLicenseAllowCheckout
      '
      Me.mnuLicenseAllowCheckout.AutoSize = False
      Me.mnuLicenseAllowCheckout.Name = "mnuLicenseAllowCheckout"
      Me.mnuLicenseAllowCheckout.Size = New System.Drawing.Size(263, 34)
      Me.mnuLicenseAllowCheckout.Tag = ""
      Me.mnuLicenseAllowCheckout.Text = "Allow License Checkout"
      '
      'mnuNetwork
      '
      Me.mnuNetwork.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNetworkSetListenerIPAddress, Me.mnuNetworkSetListenerPortNumber})
      Me.mnuNetwork.Name = "mnuNetwork"
      Me.mnuNetwork.Size = New System.Drawing.Size(64, 20)
      Me.mnuNetwork.Text = "Network"
      '
      'mnuNetworkSetListenerIPAddress
      '
      Me.mnuNetworkSetListenerIPAddress.AutoSize = False
      Me.mnuNetworkSetListenerIPAddress.Image = CType(resources.GetObject("mnuNetworkSetListenerIPAddress.Image"), System.Drawing.Image)
      Me.mnuNetworkSetListenerIPAddress.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
      Me.mnuNetworkSetListenerIPAddress.Name = "mnuNetworkSetListenerIPAddress"
      Me.mnuNetworkSetListenerIPAddress.Size = New System.Drawing.Size(206, 34)
      Me.mnuNetworkSetListenerIPAddress.Text = "Set Listener IP Address"
      '
      'mnuNetworkSetListenerPortNumber
      '
      Me.mnuNetworkSetListenerPortNumber.AutoSize = False
      Me.mnuNetworkSetListenerPortNumber.Image = CType(resources.GetObject("mnuNetworkSetListenerPortNumber.Image"), System.Drawing.Image)
      Me.mnuNetworkSetListenerPortNumber.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
      Me.mnuNetworkSetListenerPortNumber.Name = "mnuNetworkSetListenerPortNumber"
      Me.mnuNetworkSetListenerPortNumber.Size = New System.Drawing.Size(206, 34)
      Me.mnuNetworkSetListenerPortNumber.Text = "Set Listener Port Number"
      '
      'mnuView
      '
      Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewEvnoLio, Me.mnuViewStickFont, Me.mnuViewStickFontEditor, Me.mnuViewSketchNC, Me.mnuSep3, Me.mnuViewRefresh})
      Me.mnuView.Name = "mnuView"
      Me.mnuView.Size = New System.Drawing.Size(44, 20)
      Me.mnuView.Text = "View"
      '
      'mnuViewEvnoLio
      '
      Me.mnuViewEvnoLio.AutoSize = False
      Me.mnuViewEvnoLio.Name = "mnuViewEvnoLio"
      Me.mnuViewEvnoLio.Size = New System.Drawing.Size(204, 34)
      Me.mnuViewEvnoLio.Tag = ""
      Me.mnuViewEvnoLio.Text = "EvnoLio Licenses"
      '
      'mnuViewStickFont
      '
      Me.mnuViewStickFont.AutoSize = False
      Me.mnuViewStickFont.Name = "mnuViewStickFont"
      Me.mnuViewStickFont.Size = New System.Drawing.Size(204, 34)
      Me.mnuViewStickFont.Tag = ""
      Me.mnuViewStickFont.Text = "StickFont Licenses"
      '
      'mnuViewStickFontEditor
      '
      Me.mnuViewStickFontEditor.AutoSize = False
      Me.mnuViewStickFontEditor.Name = "mnuViewStickFontEditor"
      Me.mnuViewStickFontEditor.Size = New System.Drawing.Size(204, 34)
      Me.mnuViewStickFontEditor.Tag = ""
      Me.mnuViewStickFontEditor.Text = "StickFont Editor Licenses"
      '
      'mnuViewSketchNC
      '
      Me.mnuViewSketchNC.AutoSize = False
      Me.mnuViewSketchNC.Name = "mnuViewSketchNC"
      Me.mnuViewSketchNC.Size = New System.Drawing.Size(204, 34)
      Me.mnuViewSketchNC.Tag = ""
      Me.mnuViewSketchNC.Text = "SketchNC Licenses"
      '
      'mnuSep3
      '
      Me.mnuSep3.Name = "mnuSep3"
      Me.mnuSep3.Size = New System.Drawing.Size(201, 6)
      '
      'mnuViewRefresh
      '
      Me.mnuViewRefresh.AutoSize = False
      Me.mnuViewRefresh.Image = CType(resources.GetObject("mnuViewRefresh.Image"), System.Drawing.Image)
      Me.mnuViewRefresh.Name = "mnuViewRefresh"
      Me.mnuViewRefresh.ShortcutKeys = System.Windows.Forms.Keys.F5
      Me.mnuViewRefresh.Size = New System.Drawing.Size(204, 34)
      Me.mnuViewRefresh.Tag = ""
      Me.mnuViewRefresh.Text = "Refresh License View"
      '
      'mnuHelp
      '
      Me.mnuHelp.AutoSize = False
      Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpFile, Me.mnuHelpAbout})
      Me.mnuHelp.Name = "mnuHelp"
      Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
      Me.mnuHelp.Text = "Help"
      '
      'mnuHelpFile
      '
      Me.mnuHelpFile.AutoSize = False
      Me.mnuHelpFile.Image = CType(resources.GetObject("mnuHelpFile.Image"), System.Drawing.Image)
      Me.mnuHelpFile.Name = "mnuHelpFile"
      Me.mnuHelpFile.ShortcutKeys = System.Windows.Forms.Keys.F1
      Me.mnuHelpFile.Size = New System.Drawing.Size(180, 34)
      Me.mnuHelpFile.Tag = ""
      Me.mnuHelpFile.Text = "Help File"
      '
      'mnuHelpAbout
      '
      Me.mnuHelpAbout.AutoSize = False
      Me.mnuHelpAbout.Image = CType(resources.GetObject("mnuHelpAbout.Image"), System.Drawing.Image)
      Me.mnuHelpAbout.Name = "mnuHelpAbout"
      Me.mnuHelpAbout.ShortcutKeys = System.Windows.Forms.Keys.F10
      Me.mnuHelpAbout.Size = New System.Drawing.Size(180, 34)
      Me.mnuHelpAbout.Tag = ""
      Me.mnuHelpAbout.Text = "About"
      '
      'lvKeys
      '
      Me.lvKeys.BackColor = System.Drawing.Color.Gainsboro
      Me.lvKeys.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
      Me.lvKeys.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lvKeys.FullRowSelect = True
      Me.lvKeys.GridLines = True
      Me.lvKeys.HideSelection = False
      Me.lvKeys.Location = New System.Drawing.Point(12, 46)
      Me.lvKeys.Name = "lvKeys"
      Me.lvKeys.ShowGroups = False
      Me.lvKeys.Size = New System.Drawing.Size(655, 362)
      Me.lvKeys.TabIndex = 1
      Me.lvKeys.UseCompatibleStateImageBehavior = False
      Me.lvKeys.View = System.Windows.Forms.View.Details
      '
      'ColumnHeader1
      '
      Me.ColumnHeader1.Text = "Registration Name"
      '
      'ColumnHeader2
      '
      Me.ColumnHeader2.Text = "Serial Number"
      Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      '
      'ColumnHeader3
      '
      Me.ColumnHeader3.Text = "Product"
      Me.ColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      '
      'ColumnHeader4
      '
      Me.ColumnHeader4.Text = "Status"
      Me.ColumnHeader4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      '
      'ColumnHeader5
      '
      Me.ColumnHeader5.Text = "Computer Name : IP"
      Me.ColumnHeader5.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      '
      'ColumnHeader6
      '
      Me.ColumnHeader6.Text = "Elapsed Time"
      '
      'sBar
      '
      Me.sBar.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.sBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stListener, Me.stStatus, Me.stMsg})
      Me.sBar.Location = New System.Drawing.Point(0, 422)
      Me.sBar.Name = "sBar"
      Me.sBar.Size = New System.Drawing.Size(800, 28)
      Me.sBar.TabIndex = 2
      Me.sBar.Text = "StatusStrip1"
      '
      'stListener
      '
      Me.stListener.AutoSize = False
      Me.stListener.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
      Me.stListener.Name = "stListener"
      Me.stListener.Size = New System.Drawing.Size(200, 23)
      Me.stListener.Tag = "The current listener IP address and port number"
      Me.stListener.Text = "255.255.255.255 : 65535"
      '
      'stStatus
      '
      Me.stStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
      Me.stStatus.Name = "stStatus"
      Me.stStatus.Size = New System.Drawing.Size(53, 23)
      Me.stStatus.Tag = "Summary of license status"
      Me.stStatus.Text = "status"
      Me.stStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'stMsg
      '
      Me.stMsg.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
      Me.stMsg.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.stMsg.Name = "stMsg"
      Me.stMsg.Size = New System.Drawing.Size(532, 23)
      Me.stMsg.Spring = True
      Me.stMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'NotifyIcon1
      '
      Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
      Me.NotifyIcon1.Text = "EvnoLio Network License Manager"
      Me.NotifyIcon1.Visible = True
      '
      'tmrElapsedTimeUpdate
      '
      '
      'tmrUIUpdateCheck
      '
      '
      'FrmMain
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(800, 450)
      Me.Controls.Add(Me.sBar)
      Me.Controls.Add(Me.lvKeys)
      Me.Controls.Add(Me.MenuStrip1)
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MainMenuStrip = Me.MenuStrip1
      Me.Name = "FrmMain"
      Me.Text = "EvnoLio Network License Manager"
      Me.MenuStrip1.ResumeLayout(False)
      Me.MenuStrip1.PerformLayout()
      Me.sBar.ResumeLayout(False)
      Me.sBar.PerformLayout()
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub

   Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
   Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuFileExport As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuFileImport As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicense As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicenseAdd As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicenseAddFromClipboard As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicenseRemove As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicenseReset As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuLicenseAllowCheckout As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuViewEvnoLio As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuViewStickFont As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuViewStickFontEditor As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuViewSketchNC As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuViewRefresh As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuHelpFile As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuSep2 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuSep3 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents lvKeys As System.Windows.Forms.ListView
   Friend WithEvents sBar As System.Windows.Forms.StatusStrip
   Friend WithEvents stMsg As System.Windows.Forms.ToolStripStatusLabel
   Friend WithEvents TimerRefresh As System.Windows.Forms.Timer
   Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
   Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
   Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
   Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
   Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
   Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
   Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
   Friend WithEvents tmrElapsedTimeUpdate As System.Windows.Forms.Timer
   Friend WithEvents stStatus As System.Windows.Forms.ToolStripStatusLabel
   Friend WithEvents tmrUIUpdateCheck As System.Windows.Forms.Timer
   Friend WithEvents mnuNetwork As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuNetworkSetListenerIPAddress As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuNetworkSetListenerPortNumber As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents stListener As System.Windows.Forms.ToolStripStatusLabel
   Friend WithEvents mnuLicenseLock As System.Windows.Forms.ToolStripMenuItem
End Class
