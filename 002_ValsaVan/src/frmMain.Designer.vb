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
        Me.lblHostName = New System.Windows.Forms.Label()
        Me.lbMsg = New System.Windows.Forms.ListBox()
        Me.lblUIConnected = New System.Windows.Forms.Label()
        Me.sBar = New System.Windows.Forms.StatusStrip()
        Me.stMsg = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.tmrWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.tmrDataPurgeCheck = New System.Windows.Forms.Timer(Me.components)
        Me.lvKeys = New System.Windows.Forms.ListView()
        Me.clmName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmProduct = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmSerial = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmHostname = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.sBar.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblHostName
        '
        Me.lblHostName.BackColor = System.Drawing.Color.White
        Me.lblHostName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHostName.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHostName.Location = New System.Drawing.Point(180, 10)
        Me.lblHostName.Name = "lblHostName"
        Me.lblHostName.Size = New System.Drawing.Size(406, 29)
        Me.lblHostName.TabIndex = 1
        Me.lblHostName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbMsg
        '
        Me.lbMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbMsg.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbMsg.FormattingEnabled = True
        Me.lbMsg.HorizontalScrollbar = True
        Me.lbMsg.IntegralHeight = False
        Me.lbMsg.ItemHeight = 15
        Me.lbMsg.Location = New System.Drawing.Point(0, 0)
        Me.lbMsg.Name = "lbMsg"
        Me.lbMsg.Size = New System.Drawing.Size(707, 197)
        Me.lbMsg.TabIndex = 4
        '
        'lblUIConnected
        '
        Me.lblUIConnected.BackColor = System.Drawing.Color.LimeGreen
        Me.lblUIConnected.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblUIConnected.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUIConnected.ForeColor = System.Drawing.Color.White
        Me.lblUIConnected.Location = New System.Drawing.Point(5, 10)
        Me.lblUIConnected.Name = "lblUIConnected"
        Me.lblUIConnected.Size = New System.Drawing.Size(170, 29)
        Me.lblUIConnected.TabIndex = 5
        Me.lblUIConnected.Text = "UI Connected"
        Me.lblUIConnected.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'sBar
        '
        Me.sBar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.sBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stMsg})
        Me.sBar.Location = New System.Drawing.Point(0, 469)
        Me.sBar.Name = "sBar"
        Me.sBar.Size = New System.Drawing.Size(721, 25)
        Me.sBar.TabIndex = 6
        Me.sBar.Text = "StatusStrip1"
        '
        'stMsg
        '
        Me.stMsg.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.stMsg.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stMsg.Name = "stMsg"
        Me.stMsg.Size = New System.Drawing.Size(706, 20)
        Me.stMsg.Spring = True
        Me.stMsg.Text = "ToolStripStatusLabel1"
        Me.stMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrUpdate
        '
        '
        'tmrWatchDog
        '
        '
        'tmrDataPurgeCheck
        '
        '
        'lvKeys
        '
        Me.lvKeys.BackColor = System.Drawing.SystemColors.Control
        Me.lvKeys.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmName, Me.clmProduct, Me.clmSerial, Me.clmStatus, Me.clmHostname, Me.clmTime})
        Me.lvKeys.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvKeys.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvKeys.HideSelection = False
        Me.lvKeys.Location = New System.Drawing.Point(0, 0)
        Me.lvKeys.Margin = New System.Windows.Forms.Padding(2)
        Me.lvKeys.Name = "lvKeys"
        Me.lvKeys.Size = New System.Drawing.Size(707, 215)
        Me.lvKeys.TabIndex = 7
        Me.lvKeys.UseCompatibleStateImageBehavior = False
        Me.lvKeys.View = System.Windows.Forms.View.Details
        '
        'clmName
        '
        Me.clmName.Text = "Registration Name"
        Me.clmName.Width = 162
        '
        'clmProduct
        '
        Me.clmProduct.Text = "Product"
        Me.clmProduct.Width = 125
        '
        'clmSerial
        '
        Me.clmSerial.Text = "Serial Number"
        Me.clmSerial.Width = 178
        '
        'clmStatus
        '
        Me.clmStatus.Text = "Status"
        Me.clmStatus.Width = 146
        '
        'clmHostname
        '
        Me.clmHostname.Text = "Hostname"
        Me.clmHostname.Width = 138
        '
        'clmTime
        '
        Me.clmTime.Text = "Time"
        Me.clmTime.Width = 103
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Location = New System.Drawing.Point(7, 46)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(2)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbMsg)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lvKeys)
        Me.SplitContainer1.Size = New System.Drawing.Size(707, 416)
        Me.SplitContainer1.SplitterDistance = 197
        Me.SplitContainer1.TabIndex = 8
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(721, 494)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.sBar)
        Me.Controls.Add(Me.lblUIConnected)
        Me.Controls.Add(Me.lblHostName)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "EvnoLio Network License Manager Service"
        Me.sBar.ResumeLayout(False)
        Me.sBar.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblHostName As Label
    Friend WithEvents lbMsg As ListBox
    Friend WithEvents lblUIConnected As Label
    Friend WithEvents sBar As StatusStrip
    Friend WithEvents stMsg As ToolStripStatusLabel
    Friend WithEvents tmrUpdate As Timer
    Friend WithEvents tmrWatchDog As Timer
    Friend WithEvents tmrDataPurgeCheck As Timer
    Friend WithEvents lvKeys As ListView
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents clmName As ColumnHeader
    Friend WithEvents clmProduct As ColumnHeader
    Friend WithEvents clmSerial As ColumnHeader
    Friend WithEvents clmTime As ColumnHeader
    Friend WithEvents clmStatus As ColumnHeader
    Friend WithEvents clmHostname As ColumnHeader
End Class
